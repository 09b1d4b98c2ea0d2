' Hosts a configurable data-entry form as an ASP.NET user control. It reads the control and
' data-source configuration of a form and version, decides which controls are rendered, visible
' and editable, fills them from an item, from serialized JSON or from a blank record, and saves
' them back through the CRUD controller of DataControl. Initialize sets up each request in a fixed
' order, and the PreRender handler later applies section visibility and validators and writes the
' state into ViewState as JSON. LoadedValues is the shared data object: it is synchronised from
' the controls and handed to every data-source run. Control changes travel along a dependency list
' that is built once, rerunning data sources and refreshing dependent controls recursively.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports Newtonsoft.Json
Imports Telerik.Web.UI
Imports DrataVia
Imports DrataVia.AccessManagement
Imports DrataVia.Library
Imports DrataVia.Library.ContextManagement
Imports DrataVia.Monitoring
Imports DrataVia.ServerControls
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Engine.ServerControls
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Toolbox.ServerControls
Imports System.Web.UI.WebControls

Namespace FormControl

    ''' <summary>
    ''' Form id, version, item id and control type travel between postbacks in hidden fields. Every
    ''' other piece of state travels in the JSON snapshot kept in ViewState under "PageSavedState".
    ''' </summary>
    Public Class FormControlBase
        Inherits System.Web.UI.UserControl
        Implements IFormModule

#Region "Controles"
        ''' <summary>
        ''' The value "GRIDUI" switches the form to grid mode, which is read through IsGridMode.
        ''' Grid mode changes rendering order, button layout, section handling and dependency
        ''' building.
        ''' </summary>
        Protected WithEvents hidControlType As HiddenField
        ''' <summary>
        ''' Written by SetupModule from DataControl on every Initialize and read back by FormId. An
        ''' empty value reads as 0.
        ''' </summary>
        Protected WithEvents hidFormId As HiddenField
        Protected WithEvents hidVersionId As HiddenField
        ''' <summary>
        ''' Written through FormItemId. LoadObjectValues sets it back to 0 when the requested item
        ''' cannot be loaded, so a save then works on a new record.
        ''' </summary>
        Protected WithEvents hidItemId As HiddenField
        Protected WithEvents formValidatorSummary As ValidationSummary
        ''' <summary>
        ''' Supplies the form id, the version and the CRUDController. The CRUDController loads items
        ''' with GetInfo (0 gives a blank object) and persists them with Save.
        ''' </summary>
        Protected WithEvents DataControl As FormDataController
        Protected WithEvents divControles As Panel
        Protected WithEvents updFormContent As UpdatePanel
        Protected WithEvents btnOK As ZFButton
        Protected WithEvents btnSave As ZFButton
        Protected WithEvents btnCancel As ZFButton
        Protected WithEvents PopUpWindows As WindowManager
        Protected WithEvents ChildDialog As RadWindow
        Protected WithEvents GRD_HIDDENFIELDS As Panel

        Public ReadOnly Property IsGridMode As Boolean Implements IFormModule.IsGridMode
            Get
                Return hidControlType.Value = "GRIDUI"
            End Get
        End Property

#End Region


        'Private vars
        Private _UpdatedControls As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        ''' <summary>
        ''' Nothing means the list has not been computed yet. DisabledSectionIdentifiers fills it on
        ''' first use and ResetState empties it again.
        ''' </summary>
        Private _DisabledSectionIdentifiers As List(Of String) = Nothing
        Private DSManager As DataSourceManager = New DataSourceManager

#Region "Internal Attributes"

        ''' <summary>
        ''' Zero stands for no form. Any other text goes through CInt, so a non-numeric value in the
        ''' hidden field throws here.
        ''' </summary>
        Public ReadOnly Property FormId As Integer Implements IFormModule.FormId
            Get
                If String.IsNullOrWhiteSpace(hidFormId.Value) Then
                    Return 0
                Else
                    Return CInt(hidFormId.Value)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Zero makes SetupModule read the configuration through FormConfigManager instead of a
        ''' published form. SaveValues also needs a value above zero before it will save in test
        ''' mode.
        ''' </summary>
        Public ReadOnly Property FormVersion As Integer
            Get
                If String.IsNullOrWhiteSpace(hidVersionId.Value) Then
                    Return 0
                Else
                    Return CInt(hidVersionId.Value)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Identificador do Item Id do formulário sendo carregado
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FormItemId As Integer
            Get
                If String.IsNullOrWhiteSpace(hidItemId.Value) Then
                    Return 0
                Else
                    Return CInt(hidItemId.Value)
                End If
            End Get
            Set(value As Integer)
                ' The value is stored as text in the hidden field, so it survives postbacks
                ' without the ViewState snapshot.
                hidItemId.Value = value.ToString
            End Set
        End Property

        ''' <summary>
        ''' Returns the cached NewItemGUID when it is set. Otherwise it reads, through reflection,
        ''' the property of LoadedValues named by the Apelido of the GUID field configuration. Each
        ''' failure path raises an error event and returns Nothing without caching anything, so a
        ''' later call tries again. A value that is found is cached in NewItemGUID, which the
        ''' ViewState snapshot also keeps.
        ''' </summary>
        Public ReadOnly Property CurrentGUID As String Implements IFormModule.CurrentGUID
            Get
                If NewItemGUID Is Nothing Then
                    If LoadedValues Is Nothing Then
                        Monitoring.Events.Raise(EventTypes.ErrorMessage, "FormControl.CurrentGUID", "Value is not available!!")
                        Return Nothing
                    End If

                    Dim guidFieldName As String = ControlsConfig.GetGUIDConfig.Apelido
                    Dim guidProperty As Reflection.PropertyInfo = Nothing
                    If Not String.IsNullOrWhiteSpace(guidFieldName) Then
                        guidProperty = LoadedValues.GetType.GetProperty(guidFieldName)
                    End If
                    If guidProperty Is Nothing Then
                        Monitoring.Events.Raise(EventTypes.ErrorMessage, "FormControl.CurrentGUID", "Cannot find GUID Hidden property!!")
                        Return Nothing
                    End If

                    Dim guidValue As String = CStr(guidProperty.GetValue(LoadedValues))
                    If String.IsNullOrWhiteSpace(guidValue) Then
                        Monitoring.Events.Raise(EventTypes.ErrorMessage, "FormControl.CurrentGUID", "Cannot read GUID property!!")
                        Return Nothing
                    End If

                    NewItemGUID = guidValue
                End If

                Return NewItemGUID
            End Get
        End Property

        Property NewItemGUID As String


        ''' <summary>
        ''' Dados já serializados pelo objeto de controle - Podem ser os valores atuais para o persistir do objeto
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property SerializedValues As String
        ''' <summary>
        ''' Item Id do "item-pai" que acionou o item deste formulário (geralmente quando é acionado pelo controle Grid)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property ParentGUID As String

        ''' <summary>
        ''' Used as the suffix of the error event categories in SaveForm and SaveValues. SetupModule
        ''' sets it, and LoadPageState restores it.
        ''' </summary>
        Property FormAlias As String

        ''' <summary>
        ''' SetupModule replaces a Nothing result with a new FormExecConfig, so after Initialize the
        ''' button logic can read AllowPartialSave without a null check.
        ''' </summary>
        Property ExecConfig As FormExecConfig Implements IFormModule.ExecConfig

        ''' <summary>
        ''' Holds the identifiers of controls that failed the last validation. ShowValidationError
        ''' replaces the list, SaveForm clears it once validation passes, and both use it to take
        ''' the controlValidationNOK class off controls.
        ''' </summary>
        Public Property ValidationFailedControls As List(Of String) = New List(Of String)


#End Region

#Region "External Properties and Events"

        ''' <summary>
        ''' When False, CanEdit returns False for every control. LoadObjectValues sets it to False
        ''' whenever values come from SerializedValues.
        ''' </summary>
        Property Enabled As Boolean = True

        ''' <summary>
        ''' In test mode SaveValues still builds the data object and returns OK. It calls Save only
        ''' for a published version (FormVersion &gt; 0) when the setting
        ''' Lorvavex.Forms.SaveDBValuesInTestMode is True.
        ''' </summary>
        Property IsTestMode As Boolean

        ''' <summary>
        ''' Ordered identifiers of the columns shown in grid mode. The 1-based position of an
        ''' identifier becomes the Order of its PNL_ panel in CheckRenderedControls.
        ''' </summary>
        Property GridControls As IEnumerable(Of String)

        ''' <summary>
        ''' Lista de Identificadores das seções que forçam desabilitação de todos os controles incluidos (exceto Novos itens)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property DisabledSections As IEnumerable(Of String)

        ''' <summary>
        ''' Acts as both input and output. CheckRenderedControls reads the given identifiers and
        ''' then replaces the property with the computed list of hidden sections, or with an empty
        ''' list in grid mode. Because the computed list is saved in ViewState, it becomes the input
        ''' again on the next postback.
        ''' </summary>
        Property HiddenSections As IEnumerable(Of String)

        ''' <summary>
        ''' Substituições de inclusões nos arquivos instalados. Chave = Identificador; Valor = Alias do serviço que irá executar o bloco incluído
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property OverridenFiles As Dictionary(Of String, String)

        Public Property EnableCancel As Boolean
        Public Property HideButtons As Boolean
        ''' <summary>
        ''' btnSave is shown only outside grid mode, with HideButtons and EnableCancel both False,
        ''' and when this property and ExecConfig.AllowPartialSave are both True.
        ''' </summary>
        Public Property SupportsPartialSave As Boolean

        ''' <summary>
        ''' autoSaved is True when the save came from btnSave, a partial save without validation. It
        ''' is False when it came from btnOK.
        ''' </summary>
        Event FormDataSaved(formDataObject As IFormsDataObject, autoSaved As Boolean) Implements IFormModule.FormDataSaved

        Event CancelExec() Implements IFormModule.CancelExec

#End Region

#Region "Control properties"

        ''' <summary>
        ''' Holds the identifiers of the controls set up this request, and nearly every later loop
        ''' filters on it. CheckRenderedControls sets it, and it is not part of the ViewState
        ''' snapshot, so it is recomputed on each request.
        ''' </summary>
        Public Property RenderedControls As IEnumerable(Of String)

        Private Property ControlsConfigInfo As ControlConfig()

        Private Property DataSourcesConfigInfo As DataSourceConfig()

        Private Property ControlDependencies As FormDependency()

        ''' <summary>
        ''' The data object shared by loading, synchronisation, data-source execution and GUID
        ''' lookup. Whether it is Nothing after LoadPageState is what tells SetupControls that the
        ''' form has been loaded before.
        ''' </summary>
        Private Property LoadedValues As IFormsDataObject

        ''' <summary>
        ''' Display texts keyed by Apelido. UpdateLoadedValues rebuilds it for CRUD-context modules,
        ''' ControlChanged patches it from "TXT|" values, and it is passed to data sources. It is
        ''' not in the ViewState snapshot.
        ''' </summary>
        Private Property LoadedTexts As Dictionary(Of String, String)

        ''' <summary>
        ''' Maps an Apelido to another property name on the data object. LoadHiddenValues uses it
        ''' when no property has the Apelido as its name.
        ''' </summary>
        Private Property FieldsMapping As Dictionary(Of String, String)

        ''' <summary>
        ''' If SetupModule never set the backing array, GetCFGArray(Nothing) yields an empty array,
        ''' so callers loop over zero items instead of meeting Nothing.
        ''' </summary>
        Public ReadOnly Property ControlsConfig As ControlConfig() Implements IFormModule.ControlsConfig
            Get
                If ControlsConfigInfo Is Nothing Then
                    ControlsConfigInfo = GetCFGArray(Nothing)
                End If
                Return ControlsConfigInfo
            End Get
        End Property

        Public ReadOnly Property DataSourcesConfig As DataSourceConfig()
            Get
                If DataSourcesConfigInfo Is Nothing Then
                    DataSourcesConfigInfo = GetDSArray(Nothing)
                End If
                Return DataSourcesConfigInfo
            End Get
        End Property

#End Region

#Region "DataSources"

        ''' <summary>
        ''' Computed lazily from GetDisabledSections and kept for the rest of the request. The list
        ''' is empty in grid mode.
        ''' </summary>
        Private ReadOnly Property DisabledSectionIdentifiers As List(Of String)
            Get
                If _DisabledSectionIdentifiers Is Nothing Then
                    _DisabledSectionIdentifiers = GetDisabledSections()
                End If
                Return _DisabledSectionIdentifiers
            End Get
        End Property

#End Region

#Region "Event Handlers"

        Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
            RaiseEvent CancelExec()
        End Sub

#End Region

#Region "Form Methods"

        ''' <summary>
        ''' The order matters. SetupModule loads configuration and the buttons. LoadPageState then
        ''' overwrites that configuration with the saved snapshot on postbacks. SetupControls needs
        ''' the restored LoadedValues to tell a first load from a postback. AttachPostbackEvents
        ''' needs the RenderedControls and _UpdatedControls that SetupControls filled.
        ''' </summary>
        Public Sub Initialize()
            SetupModule()

            LoadPageState()
            SetupControls()
            AttachPostbackEvents()
        End Sub

        ''' <summary>
        ''' Runs after the postback event handlers, so section visibility and required validators
        ''' reflect values that changed during this request. The state is saved last so that the
        ''' snapshot holds those changes.
        ''' </summary>
        Private Sub FormControlBase_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
            UpdateSectionVisibility()
            ToggleRequiredValidators()
            SavePageState()

            If IsGridMode Then
                RegisterStartupScript("SORTGRIDCOLS", "SortGridColumns();")
            End If
        End Sub

        ''' <summary>
        ''' Renders the whole control into an in-memory StringWriter first, then writes the finished
        ''' markup to the real writer in one call.
        ''' </summary>
        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim html = New StringWriter
            MyBase.Render(New HtmlTextWriter(html))
            Dim pageContent = html.ToString
            writer.Write(pageContent)
        End Sub

#End Region

#Region "Execution Setup"

        Private Sub SetupModule()

            'Populate Control info on PageState
            hidFormId.Value = DataControl.FormId.ToString
            hidVersionId.Value = DataControl.Version.ToString

            ' A published version reads its configuration from the PublishedForm of that form and
            ' version. Version 0 reads it from the form's FormularioConfig.
            If DataControl.Version > 0 Then
                Dim pubform As Lorvavex.Forms.Objects.PublishedForm = Lorvavex.Forms.Management.PublishedForm.GetInfo(DataControl.FormId, DataControl.Version)
                ControlsConfigInfo = GetCFGArray(ConfigurationManager.GetFieldsConfiguration(pubform, False))
                DataSourcesConfigInfo = GetDSArray(ConfigurationManager.GetDataSourcesConfig(pubform))
                ExecConfig = ConfigurationManager.GetExecConfiguration(pubform)
                FieldsMapping = ConfigurationManager.GetKeyFieldsMapping(pubform)
                FormAlias = pubform.Apelido
            Else
                Dim xform As FormularioConfig = FormConfigManager.GetInfo(DataControl.FormId)
                ControlsConfigInfo = GetCFGArray(ConfigurationManager.GetFieldsConfiguration(xform, False))
                DataSourcesConfigInfo = GetDSArray(ConfigurationManager.GetDataSourcesConfig(xform))
                ExecConfig = ConfigurationManager.GetExecConfiguration(xform)
                FieldsMapping = ConfigurationManager.GetKeyFieldsMapping(xform)
                FormAlias = xform.Apelido
            End If

            If ExecConfig Is Nothing Then
                ExecConfig = New FormExecConfig()
            End If

            formValidatorSummary.HeaderText = MngGlossary.GetText("errfieldvalidate")

            ' The buttons are set up before their visibility and classes are decided below.
            btnCancel.SetupControl(IsPostBack)
            btnOK.SetupControl(IsPostBack)
            btnSave.SetupControl(IsPostBack)

            ' HideButtons hides all three buttons. Grid mode shows OK and Cancel with grid
            ' classes. Outside grid mode, EnableCancel shows Cancel. Otherwise Save may appear.
            ' For example, with EnableCancel False, SupportsPartialSave True and AllowPartialSave
            ' True, OK and Save show and Cancel is hidden.
            If HideButtons Then
                btnOK.Visible = False
                btnCancel.Visible = False
                btnSave.Visible = False
            Else
                If IsGridMode Then
                    btnCancel.CssClass = "grid-buttons grid-cancel"
                    btnOK.CssClass = "grid-buttons grid-ok"
                    btnCancel.Visible = True
                    btnSave.Visible = False
                Else
                    If EnableCancel Then
                        btnCancel.CssClass = "form-buttons form-cancel"
                        btnOK.CssClass = "form-buttons"
                        btnCancel.Visible = True
                        btnSave.Visible = False
                    Else
                        btnCancel.Visible = False
                        btnSave.Visible = SupportsPartialSave AndAlso ExecConfig.AllowPartialSave
                        If btnSave.Visible Then
                            btnSave.CssClass = "form-buttons form-partial"
                            btnOK.CssClass = "form-buttons"
                        End If
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Copies the configuration into an array. Nothing becomes an empty array, so lazy getters
        ''' never store Nothing.
        ''' </summary>
        Private Function GetCFGArray(cfgList As IEnumerable(Of ControlConfig)) As ControlConfig()
            Dim result As ControlConfig()

            If cfgList IsNot Nothing Then
                result = cfgList.ToArray
            Else
                Dim resultList As New List(Of ControlConfig)
                result = resultList.ToArray
            End If

            Return result
        End Function

        Private Function GetDSArray(dsList As IEnumerable(Of DataSourceConfig)) As DataSourceConfig()
            Dim result As DataSourceConfig()

            If dsList IsNot Nothing Then
                result = dsList.ToArray
            Else
                Dim resultList As New List(Of DataSourceConfig)
                result = resultList.ToArray
            End If

            Return result
        End Function

        ''' <summary>
        ''' Finds the configuration whose Identifier equals the argument exactly, with a
        ''' case-sensitive match. It resolves the provider module and, in grid mode, switches to the
        ''' module named by GridModuleIdentifier when one is declared. It returns that module's
        ''' field configuration. When the configuration or the module is missing, it raises an error
        ''' event and returns Nothing.
        ''' </summary>
        Public Function GetControlConfig(controlIdentifier As String) As Object Implements IFormModule.GetControlConfig

            Dim result As ControlConfig = (From c As ControlConfig In ControlsConfig
                                           Where c.Identifier.Equals(controlIdentifier)
                                           Select c).FirstOrDefault
            If result Is Nothing Then
                Monitoring.Events.Raise(EventTypes.ErrorMessage, "Forms.Execution", $"Configuration not found for {controlIdentifier} / Form:{FormId}")
                Return Nothing
            End If

            Dim myModule As ControlProviderBase = FormModule.GetModule(result.ModuleIdentifier)
            If IsGridMode AndAlso (Not String.IsNullOrWhiteSpace(myModule.GridModuleIdentifier)) Then
                myModule = FormModule.GetModule(myModule.GridModuleIdentifier)
            End If
            If myModule Is Nothing Then
                Monitoring.Events.Raise(EventTypes.ErrorMessage, "Forms.Execution", $"Module not found for {controlIdentifier} [{result.ModuleIdentifier}] / Form:{FormId}")
                Return Nothing
            End If
            Return myModule.GetFieldConfig(result)

        End Function


        ''' <summary>
        ''' Registers the script against updFormContent, so it also runs after partial UpdatePanel
        ''' postbacks. The category serves as the script key.
        ''' </summary>
        Public Sub RegisterStartupScript(category As String, scriptContent As String) Implements IFormModule.RegisterStartupScript
            ScriptManager.RegisterStartupScript(updFormContent, GetType(String), category, scriptContent, True)
        End Sub

#End Region

#Region "SetupControls"

        ''' <summary>
        ''' isFormPostBack comes from the LoadedValues restored out of ViewState, not from
        ''' Page.IsPostBack. On a first load the item values are loaded and pushed into the
        ''' controls. On a later postback the controls already hold posted values, so values of the
        ''' module matched in LoadHiddenValues are written back into their controls and LoadedValues
        ''' is refreshed from the controls.
        ''' </summary>
        Private Sub SetupControls()
            Dim isFormPostBack As Boolean = (LoadedValues IsNot Nothing)

            WriteTraceInfo("SelbeRa.FormControlBase", "CheckRenderedControls")

            ' Check control dependencies
            CheckRenderedControls()

            If Not isFormPostBack Then
                ' Carrega os valores do objeto da operação (Se aplicável)
                WriteTraceInfo("SelbeRa.FormControlBase", "LoadObjectValues")
                LoadObjectValues()
            End If

            ' Popula os controles
            WriteTraceInfo("SelbeRa.FormControlBase", "InitializeControls")
            SetupControls(isFormPostBack)

            If Not isFormPostBack Then
                WriteTraceInfo("SelbeRa.FormControlBase", "SetupControlValues")
                SetupControlValues()
            Else
                WriteTraceInfo("SelbeRa.FormControlBase", "UpdateControlValues")
                LoadHiddenValues()
                UpdateLoadedValues()
            End If

        End Sub

        ''' <summary>
        ''' In grid mode with a non-empty GridControls, each configuration that has a PNL_ panel is
        ''' shown with its 1-based position in GridControls if it is visible and listed. Otherwise
        ''' it is hidden with Order 999. For example, GridControls {B, A} gives B Order 1 and A
        ''' Order 2. Outside that case, hidden sections are computed and the rendered list holds
        ''' every visible control.
        ''' </summary>
        Private Sub CheckRenderedControls()

            If GridControls?.Any = True AndAlso IsGridMode Then
                'Check which sections hide the control
                HiddenSections = New List(Of String)

                Dim renderedList As New List(Of String)
                Dim gridControlList As List(Of String) = GridControls.ToList

                For Each c As ControlConfig In ControlsConfig
                    Dim currpanel As ZFPanel = DirectCast(Me.FindControl($"PNL_{c.Identifier}"), ZFPanel)
                    If currpanel IsNot Nothing Then
                        If IsVisibleControl(c) AndAlso GridControls.Contains(c.Identifier) Then
                            currpanel.Order = gridControlList.FindIndex(Function(x) x.Equals(c.Identifier)) + 1
                            currpanel.Visible = True
                            renderedList.Add(c.Identifier)
                        Else
                            currpanel.Order = 999
                            currpanel.Visible = False
                        End If
                    Else
                        ' Configurations without a panel are counted as rendered only for this
                        ' module identifier, which keeps their values in the save and load loops.
                        If c.ModuleIdentifier.Equals("C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6", StringComparison.OrdinalIgnoreCase) Then
                            renderedList.Add(c.Identifier)
                        End If
                    End If
                Next
                RenderedControls = renderedList

            Else
                'Check which sections hide the control
                Dim hiddenList As New List(Of String)
                For Each c As ControlConfig In ControlsConfig
                    If IsHiddenSection(c, hiddenList) Then
                        hiddenList.Add(c.Identifier)
                    End If
                Next
                HiddenSections = hiddenList

                ' A control is rendered unless its own identifier or its direct parent's
                ' identifier is in the computed hidden list, or AC_VIEW denies it.
                RenderedControls = (From c As ControlConfig In ControlsConfig
                                    Where IsVisibleControl(c)
                                    Select c.Identifier).ToArray

            End If

        End Sub

        ''' <summary>
        ''' Only configurations of the section module identifier can be hidden. A section is hidden
        ''' when HiddenSections names its Identifier, Apelido or ParentIdentifier (ignoring case),
        ''' when its parent is already in the accumulated list, or when AC_VIEW access fails.
        ''' </summary>
        Private Function IsHiddenSection(ctrl As ControlConfig, allHiddenSections As List(Of String)) As Boolean
            If Not ctrl.ModuleIdentifier.Trim.Equals("7EF7C972-91A5-49AB-82A0-B7AFD7AED5B1", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            If (HiddenSections IsNot Nothing) AndAlso HiddenSections.Any Then
                If HiddenSections.Contains(ctrl.Identifier, StringComparer.InvariantCultureIgnoreCase) OrElse
                   HiddenSections.Contains(ctrl.Apelido, StringComparer.InvariantCultureIgnoreCase) OrElse
                   HiddenSections.Contains(ctrl.ParentIdentifier, StringComparer.InvariantCultureIgnoreCase) Then
                    Return True
                End If
            End If

            If allHiddenSections.Contains(ctrl.ParentIdentifier, StringComparer.InvariantCultureIgnoreCase) Then
                Return True
            End If

            If Not CheckAccess(ctrl, "AC_VIEW") Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' The Contains checks here use default, case-sensitive string equality, and they look only
        ''' at the direct parent, which relies on the cascade already built into HiddenSections.
        ''' </summary>
        Private Function IsVisibleControl(ctrl As ControlConfig) As Boolean

            If HiddenSections.Contains(ctrl.Identifier) OrElse HiddenSections.Contains(ctrl.ParentIdentifier) Then
                Return False
            End If

            If Not CheckAccess(ctrl, "AC_VIEW") Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' An empty property grants access. A value starting with "%%|" is evaluated as a data
        ''' source, except that before LoadedValues exists, and for section configurations, it
        ''' grants access at once. A Nothing result grants access, a Boolean result is returned as
        ''' it is, and any other result becomes the role list. For example, an AC_EDIT rule whose
        ''' data source returns False makes the control read-only.
        ''' </summary>
        Private Function CheckAccess(ctrl As ControlConfig, propertyName As String) As Boolean
            Dim userRoles As String = ctrl.GetPropertyValue(Of String)(propertyName, String.Empty)
            If String.IsNullOrWhiteSpace(userRoles) Then
                Return True
            End If

            If userRoles.StartsWith("%%|") Then
                If LoadedValues Is Nothing Then
                    Return True
                End If
                If ctrl.ModuleIdentifier.Equals("7EF7C972-91A5-49AB-82A0-B7AFD7AED5B1", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
                Dim dsValue As Object = GetDataSourceValue(userRoles)
                If dsValue Is Nothing Then
                    Return True
                ElseIf dsValue.GetType Is GetType(Boolean) Then
                    Return dsValue
                Else
                    userRoles = dsValue.ToString
                End If
            End If

            Return DrataVia.AccessManagement.Security.IsInRoles(userRoles)
        End Function

        ''' <summary>
        ''' Grid mode never disables sections. Otherwise sections are collected in configuration
        ''' order with the same cascade rule as hidden sections, but checked against AC_EDIT.
        ''' </summary>
        Private Function GetDisabledSections() As List(Of String)
            Dim disabledList As New List(Of String)

            If Not IsGridMode Then
                For Each ctrl As ControlConfig In ControlsConfig
                    If IsDisabledSection(ctrl, disabledList) Then
                        disabledList.Add(ctrl.Identifier)
                    End If
                Next
            End If

            Return disabledList
        End Function

        ''' <summary>
        ''' The same matching as IsHiddenSection, against DisabledSections and AC_EDIT. A match
        ''' makes CanEdit refuse every control inside the section.
        ''' </summary>
        Private Function IsDisabledSection(ctrl As ControlConfig, allDisabledSections As List(Of String)) As Boolean
            'Check if identifier is a section ModuleIdentifier = 7EF7C972-91A5-49AB-82A0-B7AFD7AED5B1
            If Not ctrl.ModuleIdentifier.Trim.Equals("7EF7C972-91A5-49AB-82A0-B7AFD7AED5B1", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            If (DisabledSections IsNot Nothing) AndAlso DisabledSections.Any Then
                If DisabledSections.Contains(ctrl.Identifier, StringComparer.InvariantCultureIgnoreCase) OrElse
                   DisabledSections.Contains(ctrl.Apelido, StringComparer.InvariantCultureIgnoreCase) OrElse
                   DisabledSections.Contains(ctrl.ParentIdentifier, StringComparer.InvariantCultureIgnoreCase) Then
                    Return True
                End If
            End If

            If allDisabledSections.Contains(ctrl.ParentIdentifier, StringComparer.InvariantCultureIgnoreCase) Then
                Return True
            End If

            If Not CheckAccess(ctrl, "AC_EDIT") Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Runs at PreRender and only outside grid mode, over section configurations. A section
        ''' that was not rendered is hidden. VisibilityMode CONDITIONAL (the default is DIV) shows
        ''' the section only when ConditionalShow evaluates to True, and a missing or non-Boolean
        ''' result gives False. Any other mode defers to the collection rules.
        ''' </summary>
        Private Sub UpdateSectionVisibility()

            If Not IsGridMode Then
                For Each ctrl As ControlConfig In From c As ControlConfig In ControlsConfig Where c.ModuleIdentifier.Equals("7EF7C972-91A5-49AB-82A0-B7AFD7AED5B1", StringComparison.OrdinalIgnoreCase)
                    If Not RenderedControls.Contains(ctrl.Identifier) Then
                        Me.FindControl(ctrl.Identifier).Visible = False
                        Continue For
                    End If

                    Dim visibilityMode As String = ctrl.GetPropertyValue(Of String)("VisibilityMode", "DIV")
                    If visibilityMode.Equals("CONDITIONAL", StringComparison.OrdinalIgnoreCase) Then
                        Me.FindControl(ctrl.Identifier).Visible = GetDataSourceValue(Of Boolean)(ctrl.GetPropertyValue(Of String)("ConditionalShow", String.Empty), False)
                        Continue For
                    End If

                    UpdateCollectionVisibility(ctrl)
                Next
            End If
        End Sub


        ''' <summary>
        ''' Scans every control whose collection items name this section as DependentItem and reads
        ''' that control's current value. ShowOnValue shows the section only on a match, and
        ''' HideOnValue hides it only on a match. Each matching item overwrites the visibility
        ''' again, so the last rule in configuration order wins. For example, a value of "A;B" with
        ''' a ShowOnValue item "B" shows the section.
        ''' </summary>
        Private Sub UpdateCollectionVisibility(ctrl As ControlConfig)
            Dim parentControl As System.Web.UI.Control = Me.FindControl(ctrl.Identifier)

            For Each itemControl As ControlConfig In From c As ControlConfig In ControlsConfig
                                                     Where HasDependency(c.Collection, ctrl.Identifier)

                Dim currentValue As Object = CType(Me.FindControl(itemControl.Identifier), IFormControl).ControlValue

                For Each valueItem As ControlConfig.CollectionItem In (From c As ControlConfig.CollectionItem In itemControl.Collection
                                                                       Where (Not String.IsNullOrWhiteSpace(c.DependentItem)) AndAlso c.DependentItem.Equals(ctrl.Identifier, StringComparison.OrdinalIgnoreCase)
                                                                       Select c)
                    If valueItem.DependencyType = ControlConfig.DepType.ShowOnValue Then
                        parentControl.Visible = (currentValue IsNot Nothing AndAlso ControlValueOK(currentValue.ToString, valueItem.ItemValue))
                    ElseIf valueItem.DependencyType = ControlConfig.DepType.HideOnValue Then
                        parentControl.Visible = (currentValue Is Nothing) OrElse (Not ControlValueOK(currentValue.ToString, valueItem.ItemValue))
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Whitespace or empty values never match. Otherwise the trimmed value must equal
        ''' compareValue ignoring case, or one of its pieces must when it is split by "þ", ";" or
        ''' "|". For example, "x | Y" against "y" splits on "|" into "x " and " Y", and the trimmed
        ''' " Y" matches.
        ''' </summary>
        Private Function ControlValueOK(controlValue As Object, compareValue As String) As Boolean

            If String.IsNullOrWhiteSpace(controlValue) Then
                Return False
            End If

            If controlValue.ToString.Trim.Equals(compareValue.Trim, StringComparison.InvariantCultureIgnoreCase) Then
                Return True
            End If

            If HasPartialMatch(controlValue.ToString.Trim, compareValue, "þ"c) Then
                Return True
            End If

            If HasPartialMatch(controlValue.ToString.Trim, compareValue, ";"c) Then
                Return True
            End If

            If HasPartialMatch(controlValue.ToString.Trim, compareValue, "|"c) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Splits only when the separator occurs at all, and compares each trimmed piece with the
        ''' trimmed comparevalue, ignoring case.
        ''' </summary>
        Private Function HasPartialMatch(baseValue As String, comparevalue As String, separator As Char) As Boolean
            If baseValue.Contains(separator) Then
                Dim avalues As String() = baseValue.ToString.Split(separator)
                For Each avalue As String In avalues
                    If avalue.Trim.Equals(comparevalue.Trim, StringComparison.InvariantCultureIgnoreCase) Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' True when at least one collection item names controlIdentifier as its DependentItem,
        ''' compared ignoring case. A Nothing or empty collection gives False.
        ''' </summary>
        Private Function HasDependency(collection As IEnumerable(Of ControlConfig.CollectionItem), controlIdentifier As String) As Boolean
            If collection IsNot Nothing AndAlso collection.Any Then
                Return collection.Where(Function(i As ControlConfig.CollectionItem) Not String.IsNullOrWhiteSpace(i.DependentItem) AndAlso i.DependentItem.Equals(controlIdentifier, StringComparison.OrdinalIgnoreCase)).Any
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' True when any collection item names some DependentItem. It selects the controls that
        ''' produce SECTIONVIEW dependencies.
        ''' </summary>
        Private Function HasDependents(collection As IEnumerable(Of ControlConfig.CollectionItem)) As Boolean
            If collection IsNot Nothing AndAlso collection.Any Then
                Return collection.Where(Function(i As ControlConfig.CollectionItem) Not String.IsNullOrWhiteSpace(i.DependentItem)).Any
            Else
                Return False
            End If
        End Function


#Region "LoadObjectValues"

        ''' <summary>
        ''' The source is chosen in this order: an existing item by FormItemId, then
        ''' SerializedValues, then a blank object from GetInfo(0). An unknown item id falls back to
        ''' a blank object and resets the id to 0. Serialized values make the form read-only by
        ''' clearing Enabled. Only database-loaded items get their sensitive values decrypted.
        ''' ParentGUID is applied last, so it reaches every source.
        ''' </summary>
        Private Sub LoadObjectValues()
            If FormItemId <> 0 Then
                LoadedValues = DataControl.CRUDController.GetInfo(FormItemId)
                If LoadedValues IsNot Nothing Then
                    DecryptSensibleData()
                Else
                    FormItemId = 0
                    LoadedValues = DataControl.CRUDController.GetInfo(0)
                End If
            ElseIf Not String.IsNullOrWhiteSpace(SerializedValues) Then
                ' The type names embedded in the JSON select the concrete IFormsDataObject type to
                ' create.
                LoadedValues = JsonConvert.DeserializeObject(SerializedValues, New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Objects})
                Enabled = False
            Else
                LoadedValues = DataControl.CRUDController.GetInfo(0)
            End If

            If Not String.IsNullOrWhiteSpace(ParentGUID) Then
                LoadedValues.ParentGUID = ParentGUID
            End If
        End Sub

        ''' <summary>
        ''' For every configuration of this module identifier, the property is found by Apelido, or
        ''' through FieldsMapping when no property has that name, and its value is written into the
        ''' matching control. It runs on postbacks before UpdateLoadedValues, so those controls take
        ''' the values held in LoadedValues.
        ''' </summary>
        Private Sub LoadHiddenValues()
            For Each ctrl As ControlConfig In From c As ControlConfig In ControlsConfig Where c.ModuleIdentifier.Equals("C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6", StringComparison.OrdinalIgnoreCase)
                Dim myProperty As Reflection.PropertyInfo = LoadedValues.GetType.GetProperty(ctrl.Apelido)
                If myProperty Is Nothing AndAlso FieldsMapping.ContainsKey(ctrl.Apelido) Then
                    myProperty = LoadedValues.GetType.GetProperty(FieldsMapping.Item(ctrl.Apelido))
                End If
                CType(Me.FindControl(ctrl.Identifier), IFormControl).ControlValue = myProperty.GetValue(LoadedValues)
            Next
        End Sub

#End Region

        ''' <summary>
        ''' CanEdit is applied before SetupControl runs, and each control gets a "fieldname"
        ''' attribute holding its Apelido. Configured controls that are not rendered are hidden.
        ''' </summary>
        Public Sub SetupControls(isFormPostBack As Boolean)

            For Each ctrl As ControlConfig In ControlsConfig
                If RenderedControls.Contains(ctrl.Identifier) Then
                    Dim fCtrl As IFormControl = DirectCast(Me.FindControl(ctrl.Identifier), IFormControl)
                    fCtrl.ToggleEnabled(CanEdit(ctrl))
                    fCtrl.SetupControl(isFormPostBack)
                    fCtrl.SetControlAttribute("fieldname", ctrl.Apelido)
                Else
                    Me.FindControl(ctrl.Identifier).Visible = False
                End If
            Next
        End Sub

        ''' <summary>
        ''' The checks run from cheapest to costliest: the form-wide Enabled flag and the
        ''' configuration's Enabled flag, then membership of the control or its direct parent in the
        ''' disabled sections, then the AC_EDIT access rule.
        ''' </summary>
        Public Function CanEdit(ctrl As ControlConfig) As Boolean
            If (Not Enabled) OrElse (Not ctrl.Enabled) Then
                Return False
            End If
            If DisabledSectionIdentifiers.Contains(ctrl.Identifier) OrElse DisabledSectionIdentifiers.Contains(ctrl.ParentIdentifier) Then
                Return False
            End If
            Return CheckAccess(ctrl, "AC_EDIT")
        End Function

        ''' <summary>
        ''' For each rendered control, the value comes from LoadedValues when NeedControlValueLoad
        ''' allows it. DisableAfterEdit then locks the control once a value has arrived. A control
        ''' still without a value takes its DefaultValue, evaluated as a data-source expression, and
        ''' is recorded in _UpdatedControls. The closing UpdateLoadedValues copies the result back
        ''' into LoadedValues.
        ''' </summary>
        Private Sub SetupControlValues()

            'setup Control Values
            For Each ctrl As ControlConfig In From c As ControlConfig In ControlsConfig Where RenderedControls.Contains(c.Identifier)
                Dim ctrlObject As Object = Nothing
                Dim disableAfterEdit As Boolean = False

                If (LoadedValues IsNot Nothing) AndAlso NeedControlValueLoad(ctrl) Then
                    ctrlObject = GetDataObjectProperty(LoadedValues, ctrl.Apelido).GetValue(LoadedValues)
                    disableAfterEdit = ctrl.GetPropertyValue(Of Boolean)("DisableAfterEdit", False)
                End If

                'Set Default value
                If ctrlObject Is Nothing AndAlso Not String.IsNullOrWhiteSpace(ctrl.DefaultValue) Then
                    ctrlObject = GetDataSourceValue(ctrl.DefaultValue)
                    _UpdatedControls.Add(ctrl.Identifier, ctrlObject)
                End If

                If ctrlObject IsNot Nothing Then
                    ' The VB literal #12:00:00 AM# has a date part of 1 January 0001, which equals
                    ' DateTime.MinValue. That date is treated as no value, so the control stays
                    ' empty instead of showing it.
                    If Not IsDate(ctrlObject) OrElse CDate(ctrlObject) <> #12:00:00 AM# Then
                        Dim fCtrl As IFormControl = DirectCast(Me.FindControl(ctrl.Identifier), IFormControl)
                        fCtrl.ControlValue = ctrlObject
                        If disableAfterEdit Then
                            fCtrl.ToggleEnabled(False)
                        End If
                    End If
                End If

            Next

            UpdateLoadedValues()
        End Sub

        ''' <summary>
        ''' Modules that are not database fields never load a value. Database fields load when an
        ''' existing item is being edited or serialized values were supplied. For a blank record
        ''' only GUID fields are read from LoadedValues.
        ''' </summary>
        Private Function NeedControlValueLoad(ctrl As ControlConfig) As Boolean
            If Not FormModule.GetModule(ctrl.ModuleIdentifier).IsDBField Then
                Return False
            ElseIf FormItemId <> 0 Then
                Return True
            ElseIf Not String.IsNullOrWhiteSpace(SerializedValues) Then
                Return True
            ElseIf ctrl.IsGUIDField Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Looks up the exact property name first, and .NET matches it case-sensitively. Failing
        ''' that, the names CodigoAutomatico and Id stand in for each other, as do ZUserId and
        ''' CodigoUsuario, with the argument compared in lower case. Any other miss returns Nothing.
        ''' </summary>
        Public Function GetDataObjectProperty(baseObject As IFormsDataObject, propertyName As String) As Reflection.PropertyInfo
            Dim myProperty As Reflection.PropertyInfo = baseObject.GetType.GetProperty(propertyName)
            If myProperty IsNot Nothing Then
                Return myProperty
            End If

            Select Case propertyName.ToLower.Trim
                Case "codigoautomatico"
                    myProperty = baseObject.GetType.GetProperty("Id")
                Case "id"
                    myProperty = baseObject.GetType.GetProperty("CodigoAutomatico")
                Case "zuserid"
                    myProperty = baseObject.GetType.GetProperty("CodigoUsuario")
                Case "codigousuario"
                    myProperty = baseObject.GetType.GetProperty("ZUserId")
            End Select

            Return myProperty
        End Function

#Region "Decrypt / Encrypt Values"

        ''' <summary>
        ''' Only rendered controls marked Sensivel are handled, and only values starting with "!@"
        ''' are decrypted. EncryptSensibleData leaves values with that prefix untouched, so loading
        ''' and saving agree on the marker.
        ''' </summary>
        Private Sub DecryptSensibleData()
            Dim sensibleProperties As IEnumerable(Of ControlConfig) = From c As ControlConfig In ControlsConfig Where RenderedControls.Contains(c.Identifier) AndAlso c.Sensivel
            For Each pInfo In sensibleProperties
                Dim currProp As Reflection.PropertyInfo = LoadedValues.GetType.GetProperty(pInfo.Apelido)
                Dim sValue As Object = currProp.GetValue(LoadedValues)
                If Not String.IsNullOrWhiteSpace(sValue) AndAlso sValue.ToString.StartsWith("!@") Then
                    currProp.SetValue(LoadedValues, Encryption.Decrypt(sValue.ToString))
                End If
            Next
        End Sub

        ''' <summary>
        ''' A required value that is Nothing becomes the default of a value-type property, or an
        ''' empty string otherwise. Empty values pass through unencrypted. Text that already starts
        ''' with "!@" is returned as it is, so it is never encrypted twice. For example, a required
        ''' Integer with Nothing becomes 0, and "0" is then encrypted.
        ''' </summary>
        Private Function EncryptSensibleData(value As Object, pinfo As Reflection.PropertyInfo, required As Boolean) As Object
            If value Is Nothing AndAlso required Then
                value = If((pinfo.PropertyType.IsValueType), Activator.CreateInstance(pinfo.PropertyType), String.Empty)
            End If

            If String.IsNullOrWhiteSpace(value) Then
                Return value
            End If

            Dim sValue As String = value.ToString
            If sValue.StartsWith("!@") Then
                Return sValue
            Else
                Return Encryption.Encrypt(sValue, True)
            End If
        End Function

#End Region

        ''' <summary>
        ''' Every REQ_ validator is switched off first. It is switched back on only when CanEdit
        ''' allows the control and the control is visible and enabled at PreRender, so a hidden or
        ''' locked field never fails required validation.
        ''' </summary>
        Private Sub ToggleRequiredValidators()
            For Each ctrl As ControlConfig In ControlsConfig
                Dim reqValidator As System.Web.UI.Control = Me.FindControl($"REQ_{ctrl.Identifier}")
                If reqValidator IsNot Nothing Then
                    CType(reqValidator, RequiredFieldValidator).Enabled = False
                    If CanEdit(ctrl) Then
                        Dim fCtrl As IFormControl = CType(Me.FindControl(ctrl.Identifier), IFormControl)
                        If CType(fCtrl, System.Web.UI.Control).Visible AndAlso fCtrl.IsEnabled Then
                            CType(reqValidator, RequiredFieldValidator).Enabled = True
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' The control identifier is the validator ID without its four-character prefix. The
        ''' decision belongs to the provider module of that control, which receives the
        ''' configuration and the posted value.
        ''' </summary>
        Public Sub CustomValidators_ServerValidate(source As Object, args As ServerValidateEventArgs)
            Dim controlIdentifier As String = GetControlIdentifier(source)
            Dim ctrl As ControlConfig = (From c As ControlConfig In ControlsConfig Where c.Identifier.Equals(controlIdentifier)).FirstOrDefault
            Dim myModule As ControlProviderBase = FormModule.GetModule(ctrl.ModuleIdentifier)
            args.IsValid = myModule.Validate(ctrl, args.Value)
        End Sub

#End Region

#Region "SaveFormValues"

        ''' <summary>
        ''' Only direct children of this user control are scanned for failed validators. Each
        ''' failing control gets the controlValidationNOK class. Identifiers that failed before but
        ''' pass now are left in remainingFailedControls, which is the same list as
        ''' ValidationFailedControls, and have the class cleared. The message uses "\n" escapes
        ''' because it is placed inside a JavaScript alert string.
        ''' </summary>
        Private Sub ShowValidationError()
            Dim validationFailedList As IEnumerable(Of Object) = From c In Controls
                                                                 Where IsFailedValidatorControl(c)
                                                                 Select c

            Dim msgTextList As New StringBuilder
            msgTextList.Append($"{MngGlossary.GetText("errfound")} \n")

            Dim remainingFailedControls As List(Of String) = ValidationFailedControls
            Dim newFailedControls As New List(Of String)

            For Each validator As Object In validationFailedList
                Dim ctrlIdentifier As String = GetControlIdentifier(validator)
                newFailedControls.Add(ctrlIdentifier)

                If remainingFailedControls.Contains(ctrlIdentifier) Then
                    remainingFailedControls.Remove(ctrlIdentifier)
                End If

                Dim ctrl As System.Web.UI.Control = Me.FindControl(ctrlIdentifier)
                If TypeOf ctrl Is IFormControl Then
                    DirectCast(ctrl, IFormControl).SetControlClass("controlValidationNOK")
                End If

                If TypeOf validator Is RangeValidator Then
                    msgTextList.Append($"  - {DirectCast(validator, RangeValidator).ErrorMessage} \n")
                Else
                    msgTextList.Append($"  - {DirectCast(validator, BaseValidator).ErrorMessage} \n")
                End If
            Next

            ValidationFailedControls = newFailedControls

            'Remove CSS Class from controls no longer failing
            For Each failedControl As String In remainingFailedControls
                Dim ctrl As System.Web.UI.Control = Me.FindControl(failedControl)
                If TypeOf ctrl Is IFormControl Then
                    DirectCast(ctrl, IFormControl).SetControlClass(String.Empty)
                End If
            Next

            Dim eMessage As String = msgTextList.ToString
            ScriptManager.RegisterStartupScript(updFormContent, GetType(String), "FORMSVALIDATIONERR", $"alert('{eMessage}');", True)
        End Sub

        ''' <summary>
        ''' Validator IDs are expected to be a four-character prefix followed by the control
        ''' identifier. An ID shorter than four characters throws here.
        ''' </summary>
        Private Function GetControlIdentifier(source As Object) As String
            Return DirectCast(source, System.Web.UI.Control).ID.Substring(4) 'Remove base portion (REQ_/CUS_/REG_/RAN_)
        End Function

        ''' <summary>
        ''' Only CustomValidator, RequiredFieldValidator, RangeValidator and
        ''' RegularExpressionValidator count. Any other control returns False.
        ''' </summary>
        Private Function IsFailedValidatorControl(ctrl As Object) As Boolean
            If TypeOf ctrl Is System.Web.UI.WebControls.CustomValidator Then
                Return Not CType(ctrl, System.Web.UI.WebControls.CustomValidator).IsValid
            ElseIf TypeOf ctrl Is RequiredFieldValidator Then
                Return Not CType(ctrl, RequiredFieldValidator).IsValid
            ElseIf TypeOf ctrl Is RangeValidator Then
                Return Not CType(ctrl, RangeValidator).IsValid
            ElseIf TypeOf ctrl Is System.Web.UI.WebControls.RegularExpressionValidator Then
                Return Not CType(ctrl, System.Web.UI.WebControls.RegularExpressionValidator).IsValid
            End If

            Return False
        End Function

        ''' <summary>
        ''' Rebuilds LoadedTexts from scratch on each call. For each rendered control with a
        ''' matching property, the control value is copied when the control is enabled or the
        ''' property is still Nothing. A locked control therefore never overwrites a loaded value
        ''' but can fill an empty one. Texts are collected only for modules whose ContextMode is
        ''' CRUD.
        ''' </summary>
        Private Sub UpdateLoadedValues()
            LoadedTexts = New Dictionary(Of String, String)

            For Each ctrl As ControlConfig In From c As ControlConfig In ControlsConfig Where RenderedControls.Contains(c.Identifier)
                Dim fCtrl As IFormControl = DirectCast(Me.FindControl(ctrl.Identifier), IFormControl)

                Dim loadedProperty As Reflection.PropertyInfo = GetDataObjectProperty(LoadedValues, ctrl.Apelido)
                If loadedProperty IsNot Nothing Then
                    If fCtrl.IsEnabled OrElse (loadedProperty.GetValue(LoadedValues) Is Nothing) Then
                        ControlTools.TrySetValue(loadedProperty, LoadedValues, fCtrl.ControlValue, ctrl.Obrigatorio)

                        If FormModule.GetModule(ctrl.ModuleIdentifier).ContextMode = ControlProviderBase.ControlContextUsage.CRUD Then
                            LoadedTexts.Add(ctrl.Apelido, fCtrl.ControlText)
                        End If
                    End If
                End If

            Next
        End Sub

        ''' <summary>
        ''' Saves without validation. On OK it runs the after-save data sources with the saved
        ''' object and raises FormDataSaved with autoSaved True. Any other result shows the save
        ''' error alert.
        ''' </summary>
        Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
            Dim execResult As IFormModule.SaveResult = SaveForm(False)

            If execResult.ExecResult = IFormModule.ResultValue.OK Then
                WriteTraceInfo("Forms.Engine", "Running AfterSave DataSources")
                RunAfterSaveDataSources(execResult.DataValues)

                WriteTraceInfo("Forms.Engine", "SaveValues Ended")
                RaiseEvent FormDataSaved(execResult.DataValues, True)
            Else
                ScriptManager.RegisterStartupScript(updFormContent, GetType(String), "FORMSEXECERR", $"alert('{MngGlossary.GetText("errsave")}');", True)
            End If
        End Sub

        ''' <summary>
        ''' Saves with validation. NOK means ShowValidationError has already shown its alert, so
        ''' only ERR shows the save error alert. After-save data sources are not run here.
        ''' </summary>
        Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
            Dim execResult As IFormModule.SaveResult = SaveForm(True)

            If execResult.ExecResult = IFormModule.ResultValue.OK Then
                RaiseEvent FormDataSaved(execResult.DataValues, False)
            ElseIf execResult.ExecResult = IFormModule.ResultValue.ERR Then
                ScriptManager.RegisterStartupScript(updFormContent, GetType(String), "FORMSEXECERR", $"alert('{MngGlossary.GetText("errsave")}');", True)
            End If
        End Sub

        ''' <summary>
        ''' Validation uses the group "ZFV_" followed by FormId. Once validation passes, the error
        ''' class is taken off the controls listed from the last failure. UpdateLoadedValues runs
        ''' before SaveValues so that LoadedValues matches the controls. Any exception becomes ERR
        ''' after an error event.
        ''' </summary>
        Public Function SaveForm(validate As Boolean) As IFormModule.SaveResult Implements IFormModule.SaveForm
            Try
                If validate Then
                    WriteTraceInfo("Forms.Engine", "Validation Started")
                    Page.Validate($"ZFV_{FormId}")

                    If Not Page.IsValid Then
                        ShowValidationError()
                        Return New IFormModule.SaveResult With {.ExecResult = IFormModule.ResultValue.NOK}
                    End If

                    If ValidationFailedControls?.Any Then
                        For Each failedControl As String In ValidationFailedControls
                            Dim ctrl As System.Web.UI.Control = Me.FindControl(failedControl)
                            If TypeOf ctrl Is IFormControl Then
                                DirectCast(ctrl, IFormControl).SetControlClass(String.Empty)
                            End If
                        Next
                        ValidationFailedControls = New List(Of String)
                    End If

                    WriteTraceInfo("Forms.Engine", "Validation Ended")
                End If

                WriteTraceInfo("Forms.Engine", "Saving Values")
                UpdateLoadedValues()

                Return SaveValues()
            Catch ex As Exception
                Monitoring.Events.Raise(EventTypes.ErrorMessage, $"FORMS.SAVEFORM.{FormAlias.ToUpper}", ex.ToString)
                Return New IFormModule.SaveResult With {.ExecResult = IFormModule.ResultValue.ERR}
            End Try
        End Function

        ''' <summary>
        ''' Builds a fresh data object from GetInfo(FormItemId), which is blank for id 0, instead of
        ''' reusing LoadedValues. It copies only rendered controls whose module is a database field.
        ''' It uses the same rule as UpdateLoadedValues: enabled controls always write, locked ones
        ''' only fill a property that is still Nothing.
        ''' </summary>
        Private Function SaveValues() As IFormModule.SaveResult
            Try
                'Setup Data Object
                Dim objData As IFormsDataObject = DataControl.CRUDController.GetInfo(FormItemId)
                Dim pkProperty As Reflection.PropertyInfo = Nothing
                Dim pkField As IFormControl = Nothing
                Dim guidProperty As Reflection.PropertyInfo = Nothing
                Dim guidField As IFormControl = Nothing

                For Each ctrl As ControlConfig In From c As ControlConfig In ControlsConfig Where RenderedControls.Contains(c.Identifier)
                    If FormModule.GetModule(ctrl.ModuleIdentifier).IsDBField Then
                        Dim fCtrl As IFormControl = DirectCast(Me.FindControl(ctrl.Identifier), IFormControl)
                        Dim ctrlValue As Object = fCtrl.ControlValue
                        ' DateTime.MinValue from a control is saved as Nothing.
                        If IsDate(ctrlValue) AndAlso CDate(ctrlValue) = #12:00:00 AM# Then
                            ctrlValue = Nothing
                        End If

                        Dim objProperty As Reflection.PropertyInfo = GetDataObjectProperty(objData, ctrl.Apelido)

                        If fCtrl.IsEnabled OrElse (objProperty.GetValue(objData) Is Nothing) Then
                            ' Configurations of this module identifier are special fields. For an
                            ' id field only the property and control are remembered for the
                            ' result, and no value is written here. The other cases set the GUID,
                            ' the parent GUID, the current user id (0 without a user) and the
                            ' workflow ids read from ContextManager with a default of 0.
                            If ctrl.ModuleIdentifier.Equals("C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6", StringComparison.OrdinalIgnoreCase) Then
                                If ctrl.IsIdField Then
                                    If objProperty Is Nothing Then
                                        objProperty = GetDataObjectProperty(objData, "Id")
                                    End If
                                    pkProperty = objProperty
                                    pkField = fCtrl
                                ElseIf ctrl.IsGUIDField Then
                                    ' The GUID already in LoadedValues wins over the posted value.
                                    ' A new Guid is generated only when both are empty, so an item
                                    ' keeps its GUID across saves.
                                    Dim guidValue As Object = LoadedValues.GetType().GetProperty(ctrl.Apelido).GetValue(LoadedValues)
                                    If Not String.IsNullOrWhiteSpace(guidValue) Then
                                        ControlTools.TrySetValue(objProperty, objData, guidValue, True)
                                    ElseIf String.IsNullOrWhiteSpace(ctrlValue) Then
                                        ControlTools.TrySetValue(objProperty, objData, Guid.NewGuid.ToString, True)
                                    Else
                                        ControlTools.TrySetValue(objProperty, objData, ctrlValue, True)
                                    End If

                                    guidProperty = objProperty
                                    guidField = fCtrl
                                ElseIf ctrl.IsParentGUIDField Then
                                    If Not String.IsNullOrWhiteSpace(ParentGUID) Then
                                        ControlTools.TrySetValue(objProperty, objData, ParentGUID, True)
                                    ElseIf Not String.IsNullOrWhiteSpace(ctrlValue) Then
                                        ControlTools.TrySetValue(objProperty, objData, ctrlValue, True)
                                    End If
                                ElseIf ctrl.IsUserIdField OrElse ctrl.Apelido.ToLower.Trim.Equals("codigousuario") OrElse ctrl.Apelido.ToLower.Trim.Equals("userid") Then
                                    If objProperty Is Nothing Then
                                        objProperty = GetDataObjectProperty(objData, "ZUserId")
                                    End If
                                    If AdvancedManagement.UserInfoManager.CurrentUser IsNot Nothing Then
                                        ControlTools.TrySetValue(objProperty, objData, AdvancedManagement.UserInfoManager.CurrentUser.Id, True)
                                    Else
                                        ControlTools.TrySetValue(objProperty, objData, 0, True)
                                    End If
                                ElseIf ctrl.IsWorkflowId Then
                                    'Tratamento condicional para se não houver contexto, não quebre
                                    Dim wfid As Integer = ContextManager.GetContextValue(Of Integer)("%%WFLParams.ItemProcesso.Item.Id%%", 0)
                                    ControlTools.TrySetValue(objProperty, objData, wfid, True)
                                ElseIf ctrl.IsWorkflowSPId Then
                                    'Tratamento condicional para se não houver contexto, não quebre
                                    Dim wfspid = ContextManager.GetContextValue(Of Integer)("%%WFLParams.ItemProperties.SubProcessId%%", 0)
                                    ControlTools.TrySetValue(objProperty, objData, wfspid, True)
                                End If
                            Else
                                ' Sensitive values are encrypted just before assignment.
                                ' Obrigatorio decides whether Nothing is replaced by a default
                                ' value before encryption.
                                If ctrl.Sensivel Then
                                    ctrlValue = EncryptSensibleData(ctrlValue, objProperty, ctrl.Obrigatorio)
                                End If

                                ControlTools.TrySetValue(objProperty, objData, ctrlValue, ctrl.Obrigatorio)
                            End If

                        End If
                    End If
                Next

                ' The object is saved unless the form is in test mode. For example, in test mode
                ' with FormVersion 0, Save is never called, yet the result is still OK with
                ' whatever key values the object holds.
                If Not IsTestMode OrElse ((FormVersion > 0) AndAlso Settings.GetSetting(Of Boolean)("Lorvavex.Forms.SaveDBValuesInTestMode", False)) Then
                    DataControl.CRUDController.Save(objData)
                End If

                ' The key and GUID are read from the object after Save, then written back into
                ' their controls so the form shows them.
                Dim execResult As New IFormModule.SaveResult With {
                    .ExecResult = IFormModule.ResultValue.OK,
                    .PKValue = pkProperty?.GetValue(objData),
                    .GUIDValue = guidProperty?.GetValue(objData),
                    .DataValues = objData}

                If pkField IsNot Nothing Then pkField.ControlValue = execResult.PKValue
                If guidField IsNot Nothing Then guidField.ControlValue = execResult.GUIDValue

                Return execResult
            Catch ex As Exception
                Monitoring.Events.Raise(EventTypes.ErrorMessage, $"FORMS.SAVE.{FormAlias.ToUpper}", ex.ToString)
                Return New IFormModule.SaveResult With {.ExecResult = IFormModule.ResultValue.ERR}
            End Try
        End Function

#End Region

#Region "Control Dependencies"

        ''' <summary>
        ''' Dependencies are built once and kept in ViewState, but handlers must be attached again
        ''' on every request. Observed identifiers of CONTROLUPDATEDS entries are data sources, not
        ''' controls, so they are excluded from auto-postback. Controls that received a default
        ''' value replay ControlChanged so their dependents are computed immediately.
        ''' </summary>
        Private Sub AttachPostbackEvents()
            If ControlDependencies Is Nothing Then
                LoadControlDependencies()
            End If

            For Each controlIdentifier As String In (From c As FormDependency In ControlDependencies
                                                     Where Not c.DependentType = "CONTROLUPDATEDS"
                                                     Select c.ObservedIdentifier).Distinct
                Dim currControl As IFormControl = DirectCast(Me.FindControl(controlIdentifier), IFormControl)
                If currControl IsNot Nothing Then
                    currControl.SetAutoPostback(True)
                    AddHandler currControl.ControlChanged, AddressOf ControlChanged

                    If _UpdatedControls.ContainsKey(controlIdentifier) Then
                        ControlChanged(currControl, _UpdatedControls.Item(controlIdentifier))
                    End If

                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds three kinds of links. DATASOURCE makes a control's field observed by each data
        ''' source listing that field in FieldDependencies. SECTIONVIEW makes a collection control
        ''' observed for the section it drives. CONTROLUPDATEDS makes a data source observed by the
        ''' controls that consume it. For example, field A feeding DS1 and control B reading DS1
        ''' give A→DS1 and DS1→B.
        ''' </summary>
        Private Sub LoadControlDependencies()
            Dim renderedConfigs As IEnumerable(Of ControlConfig) = From c As ControlConfig In ControlsConfig
                                                                   Where (RenderedControls.Contains(c.Identifier))
                                                                   Select c


            Dim usedDataSources As New List(Of String)
            For Each ctrl As ControlConfig In renderedConfigs
                Dim datasourceList As IEnumerable(Of String) = ListDataSources(ctrl)
                If datasourceList?.Any Then
                    For Each dsIdentifier As String In datasourceList
                        If Not usedDataSources.Contains(dsIdentifier) Then
                            usedDataSources.Add(dsIdentifier)
                        End If
                    Next
                End If
            Next

            Dim dependencyList As New List(Of FormDependency)

            For Each extDS As DataSourceConfig In From d As DataSourceConfig In DataSourcesConfig
                                                  Where usedDataSources.Contains(d.Identifier)
                                                  Select d

                ' Field dependency keys are Apelido names, optionally ending in "|TXT", and the
                ' suffix is dropped before matching. For example, "Field1|TXT" matches the control
                ' whose Apelido is "Field1".
                If extDS.FieldDependencies?.Any Then
                    For Each fieldoptions As String In extDS.FieldDependencies.Keys

                        Dim fieldName As String = fieldoptions
                        ' Add Dependency for any control assigned to a DS field
                        If fieldName.EndsWith("|TXT") Then
                            fieldName = fieldName.Substring(0, fieldName.Length - 4)
                        End If

                        Dim dsControl As ControlConfig = (From c As ControlConfig In renderedConfigs
                                                          Where c.Apelido.Equals(fieldName)
                                                          Select c).FirstOrDefault

                        If dsControl IsNot Nothing AndAlso RenderedControls.Contains(dsControl.Identifier) Then
                            dependencyList.Add(New FormDependency With {
                                               .TriggeredIdentifier = extDS.Identifier,
                                                .ObservedIdentifier = dsControl.Identifier,
                                                .DependentType = "DATASOURCE"})
                        End If
                    Next
                End If
            Next

            'Check Section View dependencies
            If Not IsGridMode Then
                ' Skipped in grid mode. Each collection item with a dependency type and a
                ' DependentItem adds one link, and UpdateDependentValues ignores these links
                ' because section visibility is applied at PreRender.
                For Each ctrl As ControlConfig In renderedConfigs.Where(Function(c As ControlConfig) Me.HasDependents(c.Collection))
                    If ctrl.Collection?.Any Then
                        For Each item As ControlConfig.CollectionItem In ctrl.Collection
                            If item.DependencyType <> ControlConfig.DepType.None AndAlso (Not String.IsNullOrWhiteSpace(item.DependentItem)) Then
                                dependencyList.Add(New FormDependency With {
                                               .TriggeredIdentifier = item.DependentItem,
                                               .ObservedIdentifier = ctrl.Identifier,
                                                .DependentType = "SECTIONVIEW"})
                            End If
                        Next
                    End If
                Next
            End If

            'Check Auto-Post back fields
            For Each renderedControl In renderedConfigs


                ' A control gets a CONTROLUPDATEDS link only to data sources that already have at
                ' least one DATASOURCE link, so a data source that observes no field never
                ' triggers a refresh.
                Dim dsList As IEnumerable(Of String) = ListDataSources(renderedControl)
                If dsList?.Any Then
                    For Each usedDSIdentifier As String In dsList
                        Dim listDeps As IEnumerable(Of FormDependency) = From d As FormDependency In dependencyList
                                                                         Where d.TriggeredIdentifier = usedDSIdentifier AndAlso d.DependentType = "DATASOURCE"
                                                                         Select d
                        If listDeps.Any Then
                            'Control with the Trigger is also dependent on the ButtonAction
                            dependencyList.Add(New FormDependency With {
                                              .TriggeredIdentifier = renderedControl.Identifier,
                                               .ObservedIdentifier = usedDSIdentifier,
                                               .DependentType = "CONTROLUPDATEDS"})
                        End If
                    Next
                End If
            Next

            ControlDependencies = dependencyList.ToArray
        End Sub

        ''' <summary>
        ''' Reads each property named in Constantes.DependencyFieldNames. For values starting with
        ''' "%%|", it collects the content that Text.GetEnclosedContent extracts between pipe
        ''' delimiters, used throughout as the data source identifier. The same identifier can
        ''' appear more than once.
        ''' </summary>
        Private Function ListDataSources(config As Interfaces.IControlConfig) As IEnumerable(Of String)
            Dim result As New List(Of String)
            For Each propName As String In Constantes.DependencyFieldNames
                Dim propValue As String = config.GetPropertyValue(Of String)(propName, String.Empty)
                If Not String.IsNullOrWhiteSpace(propValue) AndAlso
                        propValue.StartsWith("%%|") Then

                    result.Add(Text.GetEnclosedContent(propValue, "|", "|"))
                End If
            Next

            Return result
        End Function


#End Region

#Region "Values methods"

        ''' <summary>
        ''' A Nothing result returns the default. Nullable targets are converted to their underlying
        ''' type. Conversion uses the invariant culture, so "1.5" becomes 1.5 as a Decimal whatever
        ''' the server culture. A failed conversion raises a warning event and returns the default.
        ''' </summary>
        Public Function GetDataSourceValue(Of T)(valuePath As String, defaultvalue As T) As T Implements IFormModule.GetDataSourceValue
            Try
                Dim dsObjectValue As Object = GetDataSourceValue(valuePath)
                If dsObjectValue Is Nothing Then
                    Return defaultvalue
                End If
                Dim ctType As Type = GetType(T)
                If (ctType.IsGenericType AndAlso ctType.GetGenericTypeDefinition Is GetType(Nullable(Of ))) Then
                    ctType = Nullable.GetUnderlyingType(ctType)
                End If
                Return CType(Convert.ChangeType(dsObjectValue, ctType, CultureInfo.InvariantCulture), T)
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.WarningMessage, "FormControlBase.GetDataSourceValue", ex.ToString)
                Return defaultvalue
            End Try
        End Function

        ''' <summary>
        ''' Text without "%%" is returned unchanged. Text with "%%" but without the "%%|" prefix is
        ''' resolved as a context macro. Otherwise the data source is executed on every call and the
        ''' value is picked from its DataSet by DSManager. An unknown data source gives an empty
        ''' string, and an exception gives Nothing.
        ''' </summary>
        Public Function GetDataSourceValue(valuePath As String) As Object Implements IFormModule.GetDataSourceValue
            WriteTraceInfo("SelbeRa.FormControlBase", $"GetDataSourceValue - START [{valuePath.Replace("%%", String.Empty)}]")

            Try
                'Check if the value is marked for DataSource Extraction
                If Not valuePath.Contains("%%") Then
                    Return valuePath
                End If

                If Not valuePath.StartsWith("%%|") Then
                    'This is a macro - get traditional value
                    Return ContextManager.GetContextValue(valuePath)
                End If

                'Identify DataSource Identifier
                Dim dataSourceIdentifier As String = Text.GetEnclosedContent(valuePath, "|", "|")

                Dim execResult As DataSet = ExecuteDataSource(dataSourceIdentifier)

                If execResult IsNot Nothing Then
                    Return DSManager.GetDataSourceValue(valuePath, execResult)
                Else
                    Return String.Empty
                End If

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.ErrorMessage, "FormControlBase.GetDataSourceValue", ex.ToString)
            Finally
                WriteTraceInfo("SelbeRa.FormControlBase", $"GetDataSourceValue - END [{valuePath.Replace("%%", String.Empty)}]")
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Both paths must be data-source expressions, otherwise the result is Nothing. The data
        ''' source is taken from valuePath and executed, and DSManager builds the text/value items
        ''' from the result, applying the two distinct flags. Exceptions are logged and give
        ''' Nothing.
        ''' </summary>
        Public Function GetDataSourceCollection(textPath As String, valuePath As String, distinctText As Boolean, distinctValue As Boolean) As IEnumerable(Of ControlConfig.CollectionItem) Implements IFormModule.GetDataSourceCollection
            Try
                'Check if the value is marked for DataSource Extraction
                If String.IsNullOrWhiteSpace(valuePath) OrElse (Not valuePath.StartsWith("%%|")) OrElse String.IsNullOrWhiteSpace(textPath) OrElse (Not textPath.StartsWith("%%|")) Then
                    Return Nothing
                End If

                'Identify DataSource Identifier
                Dim dataSourceIdentifier As String = Text.GetEnclosedContent(valuePath, "|", "|")

                Dim execResult As DataSet = ExecuteDataSource(dataSourceIdentifier)

                Return DSManager.GetDataSourceCollection(execResult, textPath, valuePath, distinctText, distinctValue)

            Catch ex As Exception
                Monitoring.Events.Raise(EventTypes.ErrorMessage, "FormControlBase.GetDataSourceCollection", ex.ToString)
            End Try

            Return Nothing
        End Function

        Private Function GetDataTable(valuepath As String, execResult As DataSet) As DataTable
            'Check if is filtered for collection
            If execResult.Tables.Count = 1 Then
                Return execResult.Tables(0)
            End If

            Dim dsName As String = Text.GetEnclosedContent(valuepath, "|", "|")
            valuepath = valuepath.Substring(valuepath.LastIndexOf("|") + 1).Replace("%%", String.Empty)

            If valuepath.Equals(".") Then
                Return execResult.Tables(0)
            End If

            'Check if valuepath is complex
            If valuepath.StartsWith("[") Then
                valuepath = $"{dsName}|{Text.GetEnclosedContent(valuepath, "[", "]")}"
            End If

            Dim resultTable As DataTable = (From d As DataTable In execResult.Tables Where d.TableName.Equals(valuepath, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
            If resultTable Is Nothing Then
                resultTable = execResult.Tables(0)
            End If
            Return resultTable
        End Function

        Private Function GetColumnName(valuepath As String, cttTable As DataTable) As String
            Dim dsName As String = Text.GetEnclosedContent(valuepath, "|", "|")
            valuepath = valuepath.Substring(valuepath.LastIndexOf("|") + 1).Replace("%%", String.Empty)

            If valuepath.Equals(".") Then
                Return cttTable.Columns(0).ColumnName
            End If

            'Check if valuepath is complex
            If valuepath.Contains("]") Then
                If valuepath.Length > (valuepath.LastIndexOf("]") + 2) Then
                    valuepath = valuepath.Substring(valuepath.LastIndexOf("]") + 2)
                Else
                    valuepath = valuepath.Replace("[", String.Empty).Replace("]", String.Empty)
                End If
            ElseIf valuepath.ToLower.Contains("/item/") Then
                valuepath = valuepath.Substring(valuepath.ToLower.IndexOf("/item/") + 6)
            End If

            Dim finalColumn As DataColumn = (From c As DataColumn In cttTable.Columns Where c.ColumnName.Equals(valuepath, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
            If finalColumn IsNot Nothing Then
                Return finalColumn.ColumnName
            End If

            'Return Nothing to indicate that it couldn't resolve a single field
            Return Nothing
        End Function

        ''' <summary>
        ''' The identifier must match a configuration exactly. The current LoadedValues, LoadedTexts
        ''' and OverridenFiles are passed along, so a query can use values the user has just
        ''' changed.
        ''' </summary>
        Private Function ExecuteDataSource(dsIdentifier As String) As DataSet
            Dim dsConfig As DataSourceConfig = (From d As DataSourceConfig In DataSourcesConfig
                                                Where d.Identifier = dsIdentifier
                                                Select d).FirstOrDefault
            If dsConfig Is Nothing Then
                Monitoring.Events.Raise(EventTypes.ErrorMessage, "FormControlBase.ExecuteDataSource", $"DSConfig NOT FOUND [{dsIdentifier}]")
                Return Nothing
            End If

            Return DSManager.ExecuteDataSource(dsConfig, FormId, FormVersion, LoadedValues, LoadedTexts, OverridenFiles)
        End Function

#End Region

#Region "Control Dependency Execution"

        ''' <summary>
        ''' LoadedValues is synchronised first so that data sources see the new value. A value
        ''' starting with "TXT|" carries a display text, stored under the sender's Apelido. For
        ''' example, "TXT|Acme" stores "Acme". Propagation then starts with an empty visited list.
        ''' </summary>
        Public Sub ControlChanged(sender As System.Web.UI.Control, newValue As Object)
            UpdateLoadedValues()

            'Check if sender is not entity autocomplete
            If (CStr(newValue) IsNot Nothing) AndAlso CStr(newValue).StartsWith("TXT|") Then
                Dim senderCfg As ControlConfig = (From c As ControlConfig In ControlsConfig
                                                  Where c.Identifier.Equals(sender.ID)
                                                  Select c).FirstOrDefault

                If senderCfg IsNot Nothing Then
                    If LoadedTexts.ContainsKey(senderCfg.Apelido) Then
                        LoadedTexts(senderCfg.Apelido) = CStr(newValue).Substring(4)
                    Else
                        LoadedTexts.Add(senderCfg.Apelido, CStr(newValue).Substring(4))
                    End If
                End If
            End If

            'There's no need to change continuity values when invoked by the AutoPostback
            UpdateDependentValues(sender.ID, New List(Of String))
        End Sub

        ''' <summary>
        ''' Walks the dependency graph depth first. The visited list stops cycles and handles each
        ''' identifier once per change. DATASOURCE runs the source and continues from it.
        ''' CONTROLUPDATEDS re-checks access, refreshes the control, and, only if its value changed,
        ''' copies the value into LoadedValues and continues from that control. For example, A→DS1→B
        ''' reruns DS1, then refreshes B. A failing dependency is logged and the loop goes on.
        ''' </summary>
        Private Sub UpdateDependentValues(senderIdentifier As String, updatedValues As List(Of String))

            If updatedValues.Contains(senderIdentifier) Then
                Return
            End If

            updatedValues.Add(senderIdentifier)

            For Each tdep As FormDependency In (From c As FormDependency In ControlDependencies
                                                Where c.ObservedIdentifier.Equals(senderIdentifier, StringComparison.InvariantCultureIgnoreCase)
                                                Select c)
                Try
                    Select Case tdep.DependentType
                        Case "DATASOURCE"
                            ExecuteDataSource(tdep.TriggeredIdentifier)
                            UpdateDependentValues(tdep.TriggeredIdentifier, updatedValues)
                        Case "CONTROLUPDATEDS"
                            Dim fCtrl As IFormControl = DirectCast(Me.FindControl(tdep.TriggeredIdentifier), IFormControl)

                            CheckAccessDependency(senderIdentifier, tdep.TriggeredIdentifier, fCtrl)

                            Dim currValue As Object = fCtrl.ControlValue
                            fCtrl.UpdateDataSourceValues(senderIdentifier)
                            Dim newValue As Object = fCtrl.ControlValue
                            ' Values are compared as strings, so a change of type alone that
                            ' renders the same text does not count as a change.
                            If CStr(currValue) <> CStr(newValue) Then
                                Dim pInfo As ControlConfig = (From c As ControlConfig In ControlsConfig
                                                              Where c.Identifier.Equals(tdep.TriggeredIdentifier)
                                                              Select c).FirstOrDefault
                                ControlTools.TrySetValue(GetDataObjectProperty(LoadedValues, pInfo.Apelido), LoadedValues, fCtrl.ControlValue, pInfo.Obrigatorio)

                                UpdateDependentValues(tdep.TriggeredIdentifier, updatedValues)
                            End If

                        Case "SECTIONVIEW" 'Ignore
                    End Select
                Catch ex As Exception
                    Monitoring.Events.Raise(EventTypes.ErrorMessage, "FormControlBase.UpdateDependentValues", ex.ToString)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Only AC_EDIT and AC_VIEW rules that reference the changing data source are evaluated
        ''' again. A Boolean result sets enabled state or visibility directly. Any other result,
        ''' Nothing included, falls back to IsInRoles with the stored rule text.
        ''' </summary>
        Private Function CheckAccessDependency(senderIdentifier As String, controlIdentifier As String, myControl As IFormControl) As Boolean
            Dim pInfo As ControlConfig = (From c As ControlConfig In ControlsConfig
                                          Where c.Identifier.Equals(controlIdentifier)
                                          Select c).FirstOrDefault

            'Check if can Edit
            Dim userRoles As String = pInfo.GetPropertyValue(Of String)("AC_EDIT", String.Empty)
            If (Not String.IsNullOrWhiteSpace(userRoles)) AndAlso userRoles.StartsWith("%%|") AndAlso
               Text.GetEnclosedContent(userRoles, "|", "|").Equals(senderIdentifier) Then

                Dim dsValue As Object = GetDataSourceValue(userRoles)
                Dim canEdit As Boolean = False
                If dsValue Is Nothing Then
                    dsValue = String.Empty
                End If
                If dsValue.GetType Is GetType(Boolean) Then
                    canEdit = dsValue
                Else
                    canEdit = DrataVia.AccessManagement.Security.IsInRoles(userRoles)
                End If

                myControl.ToggleEnabled(canEdit)
            End If

            'Check if can View
            userRoles = pInfo.GetPropertyValue(Of String)("AC_VIEW", String.Empty)
            If (Not String.IsNullOrWhiteSpace(userRoles)) AndAlso userRoles.StartsWith("%%|") AndAlso
               Text.GetEnclosedContent(userRoles, "|", "|").Equals(senderIdentifier) Then

                Dim dsValue As Object = GetDataSourceValue(userRoles)
                Dim canView As Boolean = False
                If dsValue Is Nothing Then
                    dsValue = String.Empty
                End If
                If dsValue.GetType Is GetType(Boolean) Then
                    canView = dsValue
                Else
                    canView = DrataVia.AccessManagement.Security.IsInRoles(userRoles)
                End If

                DirectCast(myControl, System.Web.UI.Control).Visible = canView
            End If

        End Function

        ''' <summary>
        ''' Runs every data source marked RunAfterSave through its provider, passing the saved
        ''' object. Each failure is logged separately, so one failing source does not stop the
        ''' others.
        ''' </summary>
        Private Sub RunAfterSaveDataSources(formsData As IFormsDataObject)
            For Each dsCfg As DataSourceConfig In From c As DataSourceConfig In DataSourcesConfig Where c.RunAfterSave
                Try
                    WriteTraceInfo("SelbeRa.FormControlBase", $"ExecuteAfterSaveDataSource [{dsCfg.Identifier}]")
                    FormsDataSources.GetProvider(dsCfg.Provider).RunDataSource(dsCfg, formsData, LoadedTexts, OverridenFiles)

                Catch ex As Exception
                    Monitoring.Events.Raise(EventTypes.ErrorMessage, "FormControlBase.RunAfterSaveDataSources", ex.ToString)
                End Try
            Next

            WriteTraceInfo("SelbeRa.FormControlBase", $"ExecuteAfterSaveDataSource - END")
        End Sub

#End Region

#Region "Extensions"

        ''' <summary>
        ''' Returns the OverridenFiles entry for the identifier, or Nothing when there is no
        ''' dictionary or no such key.
        ''' </summary>
        Public Function GetXMLContent(fileIdentifier As String) As String
            If (OverridenFiles IsNot Nothing) AndAlso OverridenFiles.ContainsKey(fileIdentifier) Then
                Return OverridenFiles.Item(fileIdentifier)
            Else
                Return Nothing
            End If
        End Function


#End Region

#Region "TraceMessages"

        ''' <summary>
        ''' Writes to the ASP.NET trace only when an HTTP context exists, but always raises the
        ''' WebTrace monitoring event.
        ''' </summary>
        Private Sub WriteTraceInfo(category As String, message As String)
            If HttpContext.Current IsNot Nothing Then
                HttpContext.Current.Trace.Write(category, message)
            End If
            Monitoring.Events.Raise(EventTypes.WebTrace, category, message)
        End Sub

#End Region

#Region "PageState Reload"

        ''' <summary>
        ''' The snapshot stored in ViewState as JSON. RenderedControls, LoadedTexts and
        ''' _UpdatedControls are not part of it and are rebuilt on every request. A new persisted
        ''' property must be added here and in SavePageState, LoadPageState and ClearPageState.
        ''' </summary>
        <Serializable>
        Private Class ControlSavedStates

            Public Property NewItemGUID As String
            Public Property Enabled As Boolean
            Public Property FormAlias As String
            Public Property IsTestMode As Boolean
            Public Property ParentGUID As String
            Public Property SerializedValues As String
            Public Property SupportsPartialSave As Boolean
            Public Property EnableCancel As Boolean
            Public Property HideButtons As Boolean
            Public Property GridControls As IEnumerable(Of String)
            Public Property DisabledSections As IEnumerable(Of String)
            Public Property HiddenSections As IEnumerable(Of String)
            Public Property ValidationFailedControls As List(Of String)

            Public Property OverridenFiles As Dictionary(Of String, String)

            Public Property LoadedValues As IFormsDataObject

            Public Property ControlDependencies As FormDependency()
            Public Property ExecConfig As FormExecConfig

            Public Property ControlsConfigInfo As ControlConfig()

            Public Property FieldsMapping As Dictionary(Of String, String)

            Public Property DataSourcesConfigInfo As DataSourceConfig()
        End Class

        ''' <summary>
        ''' On a first request there is nothing saved and the method returns at once. Otherwise
        ''' every saved value, the configuration arrays included, overwrites what SetupModule has
        ''' just loaded. The type-name setting matches SavePageState, so LoadedValues comes back as
        ''' its concrete type.
        ''' </summary>
        Private Sub LoadPageState()
            Dim savedState As Object = ViewState("PageSavedState")
            If savedState Is Nothing Then
                Return
            End If


            Dim jsonString As String = CStr(savedState)

            Dim jsonSettings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Objects}

            Dim savedValues As ControlSavedStates = JsonConvert.DeserializeObject(Of ControlSavedStates)(jsonString, jsonSettings)

            NewItemGUID = savedValues.NewItemGUID
            Enabled = savedValues.Enabled
            FormAlias = savedValues.FormAlias
            IsTestMode = savedValues.IsTestMode
            ParentGUID = savedValues.ParentGUID
            SerializedValues = savedValues.SerializedValues
            SupportsPartialSave = savedValues.SupportsPartialSave
            EnableCancel = savedValues.EnableCancel
            HideButtons = savedValues.HideButtons
            GridControls = savedValues.GridControls
            DisabledSections = savedValues.DisabledSections
            HiddenSections = savedValues.HiddenSections
            ValidationFailedControls = savedValues.ValidationFailedControls
            OverridenFiles = savedValues.OverridenFiles
            LoadedValues = savedValues.LoadedValues
            ControlDependencies = savedValues.ControlDependencies
            ExecConfig = savedValues.ExecConfig
            ControlsConfigInfo = savedValues.ControlsConfigInfo
            FieldsMapping = savedValues.FieldsMapping
            DataSourcesConfigInfo = savedValues.DataSourcesConfigInfo

        End Sub

        ''' <summary>
        ''' Called at PreRender, after every change of this request. The whole snapshot is
        ''' serialized with embedded type names and replaces the previous ViewState entry.
        ''' </summary>
        Private Sub SavePageState()
            'Save Dictionary
            Dim savedValues As New ControlSavedStates With {
                .NewItemGUID = NewItemGUID,
                .Enabled = Enabled,
                .ControlDependencies = ControlDependencies,
                .ControlsConfigInfo = ControlsConfigInfo,
                .FieldsMapping = FieldsMapping,
                .DataSourcesConfigInfo = DataSourcesConfigInfo,
                .DisabledSections = DisabledSections,
                .EnableCancel = EnableCancel,
                .HideButtons = HideButtons,
                .ExecConfig = ExecConfig,
                .FormAlias = FormAlias,
                .GridControls = GridControls,
                .HiddenSections = HiddenSections,
                .IsTestMode = IsTestMode,
                .LoadedValues = LoadedValues,
                .OverridenFiles = OverridenFiles,
                .ParentGUID = ParentGUID,
                .SerializedValues = SerializedValues,
                .SupportsPartialSave = SupportsPartialSave,
                .ValidationFailedControls = ValidationFailedControls
            }
            Dim jsonSettings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Objects}
            Dim serializedData As String = JsonConvert.SerializeObject(savedValues, jsonSettings)
            ViewState.Add("PageSavedState", serializedData)
        End Sub

        ''' <summary>
        ''' Resets every snapshot property to its declared default; Enabled goes back to True and
        ''' RenderedControls is cleared too. The ViewState entry itself is not removed.
        ''' </summary>
        Private Sub ClearPageState()
            NewItemGUID = Nothing
            Enabled = True
            FormAlias = Nothing
            IsTestMode = False
            ParentGUID = Nothing
            SerializedValues = Nothing
            SupportsPartialSave = False
            EnableCancel = False
            HideButtons = False
            GridControls = Nothing
            DisabledSections = Nothing
            HiddenSections = Nothing
            RenderedControls = Nothing
            ValidationFailedControls = Nothing

            OverridenFiles = Nothing

            LoadedValues = Nothing

            ControlDependencies = Nothing
            ExecConfig = Nothing
            ControlsConfigInfo = Nothing
            FieldsMapping = Nothing
            DataSourcesConfigInfo = Nothing
        End Sub

        ''' <summary>
        ''' Also drops the caches outside the snapshot, the default-value replays and the
        ''' disabled-section list, so they are rebuilt on the next setup.
        ''' </summary>
        Public Sub ResetState()
            _UpdatedControls = New Dictionary(Of String, Object)
            _DisabledSectionIdentifiers = Nothing

            ClearPageState()
        End Sub

#End Region

    End Class

End Namespace
