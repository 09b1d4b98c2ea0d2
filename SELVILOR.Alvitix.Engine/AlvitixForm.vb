' An abstract web control that renders as a div and builds a data-entry form from fields, groups
' and actions supplied by a subclass. LoadForm creates the instance and sets FormId, and OnInit
' then loads an optional template whose "nkform" control becomes Root, the container that fields
' go into. LoadItem gathers the form fields and hands them to OnLoadItem, where the subclass is
' expected to call AddField. AddField shares the groups, grouped and actionsGroup state across
' calls, so the order of calls decides where each control lands. Clicking an action asks the
' subclass for an object, creates or updates it through the subclass's manager, and raises Saved.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SELVILOR.Alvitix.Management
' Objects and Management both hold a FormField; this is the object.
Imports FormField = SELVILOR.Alvitix.Objects.FormField
Imports SELVILOR.Alvitix.Engine.Execution
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.AccessManagement.AdvancedManagement
Public MustInherit Class AlvitixForm
    Inherits WebControl
    Implements INamingContainer


    ''' <summary>
    ''' Carries the clicked action, the object returned by OnActionClick and the manager that stored
    ''' it to handlers of Saved.
    ''' </summary>
    Public Class FormSavedEventArgs
        Inherits EventArgs


        Private _action As AlvitixAction
        Private _saved As DBBaseObject
        Private _manager As IAlvitixManagerForm
        ''' <summary>
        ''' Friend, so these arguments are only built inside this assembly, as ActionClick does.
        ''' </summary>
        Friend Sub New(ByVal obj As DBBaseObject, ByVal manager As IAlvitixManagerForm, ByVal action As AlvitixAction)
            _action = action
            _saved = obj
            _manager = manager
        End Sub
        Public ReadOnly Property ActionTriggered() As AlvitixAction
            Get
                Return _action
            End Get
        End Property
        Public ReadOnly Property SavedObject() As DBBaseObject
            Get
                Return _saved
            End Get
        End Property
        Public ReadOnly Property Manager() As IAlvitixManagerForm
            Get
                Return _manager
            End Get
        End Property
    End Class
    Public Delegate Sub SavedEventHandler(ByVal sender As AlvitixForm, ByVal args As FormSavedEventArgs)
    Public Event Saved As SavedEventHandler

    ''' <summary>
    ''' Container that ungrouped fields and groups are added to. It is set in LoadTemplate, so
    ''' AddField needs OnInit to have run first.
    ''' </summary>
    Private Property Root() As Control
    Protected Property FormId() As Integer
    Protected Property ItemId() As Integer
    Protected Property RelatedItemId() As Integer
    Public Property IsReadOnly As Boolean
    ''' <summary>
    ''' The CSS class embeds the form id, so formid 7 gives "nfm-form nfm-form-7 fields".
    ''' </summary>
    Public Shared Function LoadForm(ByVal formid As Integer, Optional ByVal publishId As Integer = 0) As AlvitixForm
        ' CType throws if the returned instance is not a AlvitixForm. Nothing is passed through
        ' to the caller.
        Dim out As AlvitixForm = CType(ClassManagement.GetUIInstance(formid, publishId), AlvitixForm)
        If out IsNot Nothing Then
            out.FormId = formid
            out.CssClass = $"nfm-form nfm-form-{formid} fields"
        End If
        Return out
    End Function
    ''' <summary>
    ''' The form's template is read from FormId, so FormId must already be set, as LoadForm does,
    ''' before this control reaches Init.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        Dim form As SELVILOR.Alvitix.Objects.Form = SELVILOR.Alvitix.Management.Form.GetInfo(Me.FormId)
        LoadTemplate(form.TemplateFile)
    End Sub
    Private Sub LoadTemplate(ByVal template As String)
        ' Root falls back to Me so that fields still have a container when the template is blank,
        ' missing or fails to load.
        Root = Me
        ' Any exception while loading ends this method silently, and Root keeps the value it had
        ' at that moment.
        Try
            If Not String.IsNullOrWhiteSpace(template) Then
                Dim path = MapPathSecure($"~/WFContent/Alvitix/Templates/{template}")
                ' The file is checked on disk before LoadControl, so a missing template leaves
                ' Root as Me instead of failing.
                If Not String.IsNullOrWhiteSpace(path) AndAlso IO.File.Exists(path) Then
                    Dim templateControl As Control = Page.LoadControl($"~/WFContent/Alvitix/Templates/{template}")
                    If templateControl IsNot Nothing Then
                        Controls.Add(templateControl)
                        Dim uiRoot As Control = templateControl.FindControl("nkform")
                        If uiRoot IsNot Nothing Then
                            Root = uiRoot
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


    Protected Overloads Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Div
        End Get
    End Property


    ''' <summary>
    ''' The subclass builds its fields here and receives the id of the current user.
    ''' </summary>
    Protected MustOverride Sub OnLoadItem(ByVal itemid As Integer, relatedItemId As Integer, ByVal userId As Integer, ByVal fields As IEnumerable(Of FormField))
    ''' <summary>
    ''' Loads fields for a stored item by its id, filling their data sources first.
    ''' </summary>
    Public Sub LoadItem(ByVal itemid As Integer, Optional relatedItemId As Integer = 0, Optional ByVal dataSources As Dictionary(Of Integer, DataTable) = Nothing)
        Dim fields As IEnumerable(Of FormField) = FormExecution.GetFormFields(SELVILOR.Alvitix.Management.Form.GetInfo(FormId).GUID, itemid)
        FormExecution.LoadDataSources(fields, dataSources, False)
        ' Both ids are stored before the engine check, so they keep the new values even when the
        ' check throws.
        Me.ItemId = itemid
        Me.RelatedItemId = relatedItemId
        ' Without a loaded engine the subclass is never called and an ArgumentException carries
        ' the glossary text for "errdllnotloaded".
        If DirectCast(New FormManagement(FormId), IAlvitixEngine).IsLoaded Then
            OnLoadItem(itemid, relatedItemId, UserInfoManager.CurrentUser.Id, fields)
        Else
            Throw New ArgumentException(MngGlossary.GetText("errdllnotloaded"))
        End If

    End Sub

    ''' <summary>
    ''' Fills fields from a value map. It keeps the ItemId and RelatedItemId from an earlier
    ''' LoadItem call, or 0, and skips the engine check.
    ''' </summary>
    Public Sub LoadItem(ByVal values As Dictionary(Of String, Object), Optional ByVal datasources As Dictionary(Of Integer, DataTable) = Nothing)
        Dim fields As IEnumerable(Of FormField) = FormExecution.GetFormFields(SELVILOR.Alvitix.Management.Form.GetInfo(FormId).GUID, values)
        FormExecution.LoadDataSources(fields, datasources, False)
        OnLoadItem(ItemId, RelatedItemId, UserInfoManager.CurrentUser.Id, fields)
    End Sub
    Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)

        ' Read-only forms omit data-sources-url.
        If Not IsReadOnly Then
            ' RelatedItemId is 0 unless LoadItem set it. FormId 5 gives
            ' "~/api/alvitix/forms/5/items/0/sources/" before resolving.
            Dim urlTemplate As String = $"~/api/alvitix/forms/{FormId}/items/{RelatedItemId}/sources/"
            writer.AddAttribute("data-sources-url", ResolveClientUrl(urlTemplate))
        End If
        MyBase.AddAttributesToRender(writer)
    End Sub
    ''' <summary>
    ''' Wired only by AddField, and only to actions that are not hidden as read-only.
    ''' </summary>
    Private Sub ActionClick(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsReadOnly Then
            Dim action As AlvitixAction = TryCast(sender, AlvitixAction)
            If action IsNot Nothing Then
                Dim saved As DBBaseObject = OnActionClick(action)
                Dim manager As IAlvitixManagerForm = GetManager()
                ' An ItemId of 0 or less means a new item, so the object is created instead of
                ' updated.
                If ItemId > 0 Then
                    manager.Update(saved)
                Else
                    manager.Create(saved)
                End If
                ' Saved is raised only after the manager returns, so an exception from Create or
                ' Update means the event is not raised.
                RaiseEvent Saved(Me, New FormSavedEventArgs(saved, manager, action))
            End If
        End If
    End Sub
    Protected MustOverride Function OnActionClick(ByVal action As AlvitixAction) As DBBaseObject
    Protected MustOverride Function GetManager() As IAlvitixManagerForm
    ''' <summary>
    ''' Groups already placed, keyed by name.
    ''' </summary>
    Private groups As IDictionary(Of String, AlvitixGroup)
    ''' <summary>
    ''' Fields waiting for a group with their name to be added.
    ''' </summary>
    Private grouped As IDictionary(Of String, IList(Of Control))
    ''' <summary>
    ''' The actions group for the current run of consecutive actions. PrepareField clears it when a
    ''' non-action field arrives.
    ''' </summary>
    Private actionsGroup As AlvitixActionsGroup
    Protected Function AddField(Of T As Control)(ByVal field As T, Optional ByVal groupName As String = Nothing) As T
        Dim fieldGroup As AlvitixGroup = TryCast(CType(field, Object), AlvitixGroup)
        Dim action As AlvitixAction = TryCast(CType(field, Object), AlvitixAction)

        ' A read-only action is hidden and returned unplaced, so it is never wired to ActionClick.
        If IsReadOnly AndAlso action IsNot Nothing Then
            field.Visible = False
            Return field
        End If


        If fieldGroup IsNot Nothing Then
            Root.Controls.Add(fieldGroup)
            If groups Is Nothing Then
                groups = New Dictionary(Of String, AlvitixGroup)
            End If
            ' Dictionary.Add throws on a duplicate group name or on a Nothing name.
            groups.Add(groupName, fieldGroup)

            ' Fields queued before their group existed move into it in the order they were queued.
            If grouped IsNot Nothing AndAlso grouped.ContainsKey(groupName) Then
                Dim list As IList(Of Control) = grouped(groupName)
                grouped.Remove(groupName)
                For Each control As Control In list
                    fieldGroup.Controls.Add(control)
                Next
            End If
        Else

            ' Actions A and B, then field C, then action D. A creates the group (had False), which
            ' is placed. B finds had and has both True, so it only joins. C clears the group (has
            ' False) and is placed. D starts and places a new group.
            Dim hadActionsGroup As Boolean = actionsGroup IsNot Nothing
            Dim prepared As Control = PrepareField(field)
            Dim hasActionsGroup As Boolean = actionsGroup IsNot Nothing
            ' Consecutive actions share one AlvitixActionsGroup, which is placed only when it is
            ' first created. A later action in the same run only joins the group, which is
            ' already in the tree. A non-action field is placed directly.
            If Not hadActionsGroup OrElse Not hasActionsGroup Then
                If String.IsNullOrWhiteSpace(groupName) Then
                    Root.Controls.Add(prepared)
                Else
                    AddToGroup(prepared, groupName)
                End If
            End If

        End If

        ' Groups and fields that are AlvitixControls take the form's current read-only flag. Later
        ' changes to IsReadOnly do not reach them.
        Dim ctrl As AlvitixControl = TryCast(CType(field, Object), AlvitixControl)
        If ctrl IsNot Nothing Then
            ctrl.IsReadOnly = IsReadOnly
        End If
        If action IsNot Nothing Then
            AddHandler action.Click, AddressOf ActionClick
        End If
        Return field
    End Function
    ''' <summary>
    ''' Returns the field itself, or, for an action, the shared actions group that now holds it.
    ''' </summary>
    Private Function PrepareField(Of T As Control)(ByVal field As T) As Control

        If Not (TypeOf CType(field, Object) Is AlvitixAction) Then
            actionsGroup = Nothing
            Return field
        End If
        If actionsGroup Is Nothing Then
            actionsGroup = New AlvitixActionsGroup
        End If
        ' Hides the whole actions group when the form is read-only.
        actionsGroup.Visible = Not IsReadOnly
        actionsGroup.Controls.Add(CType(field, Control))
        Return actionsGroup
    End Function
    ''' <summary>
    ''' Adds the field to its named group if that group exists, otherwise queues it in grouped.
    ''' </summary>
    Private Sub AddToGroup(ByVal field As Control, ByVal groupName As String)
        If groups IsNot Nothing AndAlso groups.ContainsKey(groupName) Then
            groups(groupName).Controls.Add(field)
        Else
            ' The group does not exist yet, so the field is queued here. If no AlvitixGroup with
            ' this name is ever added, the field stays queued and never enters the control
            ' tree.
            If grouped Is Nothing Then
                grouped = New Dictionary(Of String, IList(Of Control))
            End If
            If grouped.ContainsKey(groupName) Then
                grouped(groupName).Add(field)
            Else
                grouped.Add(groupName, New List(Of Control)(New Control() {field}))
            End If
        End If
    End Sub

End Class
