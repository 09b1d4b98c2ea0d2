' Hosts dynamically compiled form controls inside ASP.NET server controls. FormDataController
' lazily creates a DataManager for a form id and version. FormLoader keeps its settings in
' ViewState so they survive postbacks. It resolves a form id from an alias when needed, ensures
' the form's compiled code exists, loads the resulting control as its child, copies its settings
' onto it and relays the child's save and cancel events. Initialize runs on every Load but builds
' the child only while the loader has no child controls, and ClearFormControl empties the loader
' and bumps StateId so that the next load gets a fresh child ID.
Imports System.ComponentModel
Imports System.Web.UI
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Engine.FormControl
Imports Newtonsoft.Json

Namespace ServerControls

    Public Class FormDataController
        Inherits System.Web.UI.WebControls.WebControl
        Implements INamingContainer

        Public Property FormId As Integer
        Public Property Version As Integer

        Private _CRUDController As DataManager
        ''' <summary>
        ''' The DataManager is created on first read and then reused. Changing FormId or Version
        ''' afterwards does not rebuild it, so both must be set before the first access.
        ''' </summary>
        Public ReadOnly Property CRUDController As DataManager
            Get
                If _CRUDController Is Nothing Then
                    _CRUDController = New DataManager(FormId, Version)
                End If
                Return _CRUDController
            End Get
        End Property

        Private Sub FormDataController_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        End Sub
    End Class

    ''' <summary>
    ''' Each setting is stored in ViewState under its own key. ViewState.Add overwrites an existing
    ''' entry, so setters can be called repeatedly.
    ''' </summary>
    Public Class FormLoader
        Inherits System.Web.UI.WebControls.WebControl
        Implements INamingContainer
        Implements IFormExecParams

        ''' <summary>
        ''' An unset FormId reads as 0, which Initialize treats as a request to resolve the id from
        ''' FormAlias.
        ''' </summary>
        Public Property FormId As Integer
            Get
                If Me.ViewState("FormId") Is Nothing Then
                    Return 0
                End If
                Return Me.ViewState("FormId")
            End Get
            Set(value As Integer)
                Me.ViewState.Add("FormId", value)
            End Set
        End Property

        Public Delegate Sub FormDataSavedEventHandler(formData As IFormsDataObject, isPartialSave As Boolean)
        ''' <summary>
        ''' Raised with the child's arguments whenever the loaded form reports a save; the partial
        ''' flag passes through unchanged.
        ''' </summary>
        Public Event FormDataSaved As FormDataSavedEventHandler

        ''' <summary>
        ''' This property has no default, so an unset alias reads as Nothing, which the
        ''' IsNullOrWhiteSpace check in Initialize treats as absent.
        ''' </summary>
        Public Property FormAlias As String Implements IFormExecParams.FormAlias
            Get
                Return Me.ViewState("FormAlias")
            End Get
            Set(value As String)
                Me.ViewState.Add("FormAlias", value)
            End Set
        End Property

        ''' <summary>
        ''' Stored under the key VersionId. 0 makes LoadForm compile the test version, and a
        ''' positive value makes it ensure that version is compiled.
        ''' </summary>
        Public Property FormVersion As Integer
            Get
                If Me.ViewState("VersionId") Is Nothing Then
                    Return 0
                End If
                Return Me.ViewState("VersionId")
            End Get
            Set(value As Integer)
                Me.ViewState.Add("VersionId", value)
            End Set
        End Property

        ''' <summary>
        ''' Used only in the child control ID. ClearFormControl increments it so that each reload
        ''' gets a new ID.
        ''' </summary>
        Public Property StateId As Integer
            Get
                If ViewState("StateId") Is Nothing Then
                    Return 0
                End If
                Return ViewState("StateId")
            End Get
            Set(value As Integer)
                ViewState.Add("StateId", value)
            End Set
        End Property

        ''' <summary>
        ''' Forwarded to GetControlPath as its last argument, so it can change which control path is
        ''' loaded.
        ''' </summary>
        Public Property IsFormGrid As Boolean
            Get
                If ViewState("IsFormGrid") Is Nothing Then
                    Return False
                End If
                Return Me.ViewState("IsFormGrid")
            End Get
            Set(value As Boolean)
                Me.ViewState.Add("IsFormGrid", value)
            End Set
        End Property

        Public Property GridControls As IEnumerable(Of String) Implements IFormExecParams.GridControls
            Get
                If Me.ViewState("GridControls") Is Nothing Then
                    Return Nothing
                End If
                Return Me.ViewState("GridControls")
            End Get
            Set(value As IEnumerable(Of String))
                Me.ViewState.Add("GridControls", value)
            End Set
        End Property

        ''' <summary>
        ''' An unset ParentGUID reads as an empty string rather than Nothing.
        ''' </summary>
        Public Property ParentGUID As String Implements IFormExecParams.ParentGUID
            Get
                If Me.ViewState("ParentGUID") Is Nothing Then
                    Return String.Empty
                End If
                Return Me.ViewState("ParentGUID")
            End Get
            Set(value As String)
                Me.ViewState.Add("ParentGUID", value)
            End Set
        End Property

        Public Property IsTestMode As Boolean Implements IFormExecParams.IsTestMode
            Get
                If Me.ViewState("IsTestMode") Is Nothing Then
                    Return False
                End If
                Return Me.ViewState("IsTestMode")
            End Get
            Set(value As Boolean)
                Me.ViewState.Add("IsTestMode", value)
            End Set
        End Property

        Public Property FormItemId As Integer Implements IFormExecParams.FormItemId
            Get
                If Me.ViewState("FormItemId") Is Nothing Then
                    Return 0
                End If
                Return Me.ViewState("FormItemId")
            End Get
            Set(value As Integer)
                Me.ViewState.Add("FormItemId", value)
            End Set
        End Property

        Public Property SupportsPartialSave As Boolean
            Get
                If Me.ViewState("SupportsPartialSave") Is Nothing Then
                    Return False
                End If
                Return Me.ViewState("SupportsPartialSave")
            End Get
            Set(value As Boolean)
                Me.ViewState.Add("SupportsPartialSave", value)
            End Set
        End Property

        Public Property EnableCancel As Boolean
            Get
                If Me.ViewState("EnableCancel") Is Nothing Then
                    Return False
                End If
                Return Me.ViewState("EnableCancel")
            End Get
            Set(value As Boolean)
                Me.ViewState.Add("EnableCancel", value)
            End Set
        End Property

        Public Property HideButtons As Boolean
            Get
                If Me.ViewState("HideButtons") Is Nothing Then
                    Return False
                End If
                Return Me.ViewState("HideButtons")
            End Get
            Set(value As Boolean)
                Me.ViewState.Add("HideButtons", value)
            End Set
        End Property

        ''' <summary>
        ''' SerializedValues reads as Nothing when unset.
        ''' </summary>
        Public Property SerializedValues As String Implements IFormExecParams.SerializedValues
            Get
                Return ViewState("SerializedValues")
            End Get
            Set(value As String)
                ViewState.Add("SerializedValues", value)
            End Set
        End Property

        Public Property DisabledSections As IEnumerable(Of String) Implements IFormExecParams.DisabledSections
            Get
                If Me.ViewState("DisabledSections") Is Nothing Then
                    Return Nothing
                End If
                Return Me.ViewState("DisabledSections")
            End Get
            Set(value As IEnumerable(Of String))
                Me.ViewState.Add("DisabledSections", value)
            End Set
        End Property

        Public Property HiddenSections As IEnumerable(Of String) Implements IFormExecParams.HiddenSections
            Get
                If Me.ViewState("HiddenSections") Is Nothing Then
                    Return Nothing
                End If
                Return Me.ViewState("HiddenSections")
            End Get
            Set(value As IEnumerable(Of String))
                Me.ViewState.Add("HiddenSections", value)
            End Set
        End Property

        ''' <summary>
        ''' Delegates to the WebControl property, so the interface member and the base share one
        ''' value, which LoadForm copies onto the child.
        ''' </summary>
        Public Overrides Property Enabled As Boolean Implements IFormExecParams.Enabled
            Get
                Return MyBase.Enabled
            End Get
            Set(value As Boolean)
                MyBase.Enabled = value
            End Set
        End Property

        Public Property OverridenFiles As Dictionary(Of String, String) Implements IFormExecParams.OverridenFiles
            Get
                If Me.ViewState("OverridenFiles") Is Nothing Then
                    Return Nothing
                End If
                Return Me.ViewState("OverridenFiles")
            End Get
            Set(value As Dictionary(Of String, String))
                Me.ViewState.Add("OverridenFiles", value)
            End Set
        End Property

        Public Event ExecCancelled()


        Public Sub Initialize()
            ' The alias is resolved only when FormId is 0. An alias that matches no form leaves
            ' FormId at 0, and nothing is loaded.
            If FormId = 0 And Not String.IsNullOrWhiteSpace(FormAlias) Then
                Dim form = FormManagement.GetByAlias(FormAlias)
                If form IsNot Nothing Then
                    FormId = form.Id
                End If
            End If

            ' The Controls.Count check lets Load call this on every request while building the
            ' child at most once.
            If FormId > 0 AndAlso Me.Controls.Count = 0 Then
                'Carrega o formulário no formloader.
                LoadForm()
            End If
        End Sub

        Private Sub FormDataController_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            Initialize()
        End Sub

        Private Sub LoadForm()
            ' A form id with no configuration leaves the loader empty, without an error.
            Dim formInfo As FormularioConfig = FormConfigManager.GetInfo(FormId)
            If formInfo Is Nothing Then
                Return
            End If

            ' The alias is refreshed from configuration, overwriting any alias the caller set.
            FormAlias = formInfo.Apelido

            ' A positive version only ensures its code is compiled. With version 0 the test
            ' version is compiled from formInfo, and a False result shows the glossary error texts
            ' instead of the form.
            If FormVersion > 0 Then
                FormsCompiler.CompilerTools.EnforceCodeCompiled(FormId, FormVersion)
            ElseIf Not FormsCompiler.CompilerTools.CompileTestVersion(formInfo) Then
                Me.Controls.Add(New LiteralControl($"<h3>{MngGlossary.GetText("errtestversion")}</h3><br /><h4>{MngGlossary.GetText("checklog")}</h4>"))
                Return
            End If

            ' The path depends on id, alias, version and IsFormGrid. DirectCast throws if the
            ' loaded control is not a FormControlBase.
            Dim formControl As FormControlBase = DirectCast(Page.LoadControl(FormsCompiler.CompilerTools.GetControlPath(formInfo.Id, formInfo.Apelido, FormVersion, True, IsFormGrid)), FormControlBase)
            formControl.ID = GetLoadedControlId()
            formControl.Enabled = Enabled
            formControl.IsTestMode = IsTestMode
            formControl.ParentGUID = ParentGUID
            formControl.SerializedValues = SerializedValues
            formControl.DisabledSections = DisabledSections
            formControl.SupportsPartialSave = SupportsPartialSave
            formControl.HiddenSections = HiddenSections
            formControl.OverridenFiles = OverridenFiles
            formControl.EnableCancel = EnableCancel
            formControl.FormItemId = FormItemId
            formControl.GridControls = GridControls
            formControl.HideButtons = HideButtons

            ' The child's events are re-raised through the loader's own events, so pages subscribe
            ' only to the loader.
            AddHandler formControl.FormDataSaved, AddressOf FormControlDataSaved
            AddHandler formControl.CancelExec, AddressOf FormCancelled

            ' The child joins Controls before its Initialize runs. From then on Controls.Count is
            ' nonzero, and later Initialize calls skip LoadForm.
            Me.Controls.Add(formControl)
            formControl.Initialize()
        End Sub

        ''' <summary>
        ''' Example: loader ID "main", FormId 12, FormVersion 0 and StateId 3 give "FImain_12_0_3".
        ''' </summary>
        Private Function GetLoadedControlId() As String
            Return $"FI{Me.ID}_{FormId}_{FormVersion}_{StateId}"
        End Function

        ''' <summary>
        ''' Only FormId, FormAlias and StateId change, and FormVersion and the other settings keep
        ''' their values. The first child, if it is a FormControlBase, is reset before the list is
        ''' cleared. Afterwards Initialize loads nothing until a FormId or FormAlias is set again.
        ''' </summary>
        Public Sub ClearFormControl()
            FormId = 0
            FormAlias = String.Empty
            StateId += 1

            If Me.Controls.Count > 0 Then
                Dim loadedForm As FormControlBase = TryCast(Me.Controls(0), FormControlBase)
                If loadedForm IsNot Nothing Then
                    loadedForm.ResetState()
                End If
                Me.Controls.Clear()
            End If
        End Sub

        Private Sub FormControlDataSaved(formData As IFormsDataObject, isPartial As Boolean)
            RaiseEvent FormDataSaved(formData, isPartial)
        End Sub

        Private Sub FormCancelled()
            RaiseEvent ExecCancelled()
        End Sub

    End Class
End Namespace
