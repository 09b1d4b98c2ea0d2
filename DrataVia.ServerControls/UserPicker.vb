' A Telerik combo box for picking a user, whose items are loaded on demand from the access-control
' handler endpoint instead of being bound up front. Its settings (owner, global inclusion, item
' count box, render style, disabled items) are kept in view state next to the base state, so they
' survive postbacks. Initialize runs on every Load and turns those settings into the web service
' method and rendering options. Setting SelectedValue looks the user up, so a name shows before
' any request is made, and Reset clears the box and rebuilds the service method.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.Globalization
Imports DrataVia.Objects.Interfaces
Imports Telerik.Web.UI

Public Class UserPicker
    Inherits RadComboBox
    Implements INamingContainer

    Private _Glossary As New LocalGlossary
    Private _Owner As Integer
    Private _IncludeGlobal As Boolean
    ''' <summary>
    ''' Nullable so that leaving it unset is distinct from False; Initialize then shows the
    ''' more-results box by default.
    ''' </summary>
    Private _ShowItemCount As Boolean?
    Private _RenderStyle As String
    Private _DisableItems As String

    Public Property Owner As Integer
        Get
            Return _Owner
        End Get
        Set(ByVal value As Integer)
            _Owner = value
        End Set
    End Property

    Public Property IncludeGlobal As Boolean
        Get
            Return _IncludeGlobal
        End Get
        Set(ByVal value As Boolean)
            _IncludeGlobal = value
        End Set
    End Property

    Public Property ShowItemCount As Boolean?
        Get
            Return _ShowItemCount
        End Get
        Set(value As Boolean?)
            _ShowItemCount = value
        End Set
    End Property

    Public Property RenderStyle As String
        Get
            Return _RenderStyle
        End Get
        Set(value As String)
            _RenderStyle = value
        End Set
    End Property

    Public Property DisableItems As String
        Get
            Return _DisableItems
        End Get
        Set(value As String)
            _DisableItems = value
        End Set
    End Property

    ''' <summary>
    ''' Maps straight onto the base ItemsPerRequest, the number of items fetched in each
    ''' load-on-demand request.
    ''' </summary>
    Public Property MaxResults As Integer
        Get
            Return ItemsPerRequest
        End Get
        Set(value As Integer)
            ItemsPerRequest = value
        End Set
    End Property

    Public Overrides Property SelectedValue As String
        Get
            ' An empty selection reads as "0", so callers always get a string that converts to an
            ' integer.
            If String.IsNullOrEmpty(MyBase.SelectedValue) Then
                Return "0"
            Else
                Return MyBase.SelectedValue
            End If
        End Get
        Set(ByVal value As String)
            ' A numeric id replaces the item list with a single entry for that user, so the name
            ' can be displayed without a service call. Non-numeric or unknown ids still reach the
            ' base setter, just without that entry.
            If Not String.IsNullOrEmpty(value) AndAlso IsNumeric(value) Then

                Items.Clear()
                Dim User As IUserInfo = UserInfoManager.GetUser(CInt(value))
                If User IsNot Nothing Then
                    Items.Add(New RadComboBoxItem(User.FullName, CStr(User.Id)))
                    SelectedIndex = 0
                End If
            End If
            MyBase.SelectedValue = value
        End Set
    End Property

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        ' The layout must match SaveViewState: slot 0 is the base state, and slots 1 to 5 are the
        ' custom fields in that order. Slot 6 is saved but never read.
        Dim myState() As Object = CType(savedState, Object())
        _Owner = CInt(myState(1))
        _IncludeGlobal = CBool(myState(2))
        _ShowItemCount = CType(myState(3), Boolean?)
        _RenderStyle = CStr(myState(4))
        _DisableItems = CStr(myState(5))
        MyBase.LoadViewState(myState(0))
    End Sub

    Protected Overrides Function SaveViewState() As Object
        Return New Object() {MyBase.SaveViewState(), _Owner, _IncludeGlobal, _ShowItemCount, _RenderStyle, _DisableItems, Nothing}
    End Function

    Public Sub Initialize()
        ' Runs on every Load, so property values set before Load decide the request settings.
        EmptyMessage = _Glossary.GetText("seluser", Nothing)
        EnableLoadOnDemand = True
        EnableVirtualScrolling = True
        Height = Unit.Pixel(150)
        If ShowItemCount.HasValue Then
            ShowMoreResultsBox = ShowItemCount.Value
        Else
            ShowMoreResultsBox = True
        End If
        LoadingMessage = _Glossary.GetText("loading", Nothing)
        WebServiceSettings.Method = AccessControlHandler.GetHandlerMethod("GetUsers", Owner, False, IncludeGlobal, DisableItems, Nothing)
        WebServiceSettings.Path = "/AccessControlHandler.axd"
        ' A blank style gives Classic and "HTML5" gives Native. Any other value gives Lightweight.
        If Not String.IsNullOrWhiteSpace(RenderStyle) Then
            Select Case RenderStyle
                Case "HTML5"
                    RenderMode = Telerik.Web.UI.RenderMode.Native
                Case Else
                    RenderMode = Telerik.Web.UI.RenderMode.Lightweight
            End Select
        Else
            RenderMode = Telerik.Web.UI.RenderMode.Classic
        End If
    End Sub

    Private Sub RolePicker_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Initialize()
    End Sub

    ''' <summary>
    ''' Shadows the base event to hand subscribers the new text and value directly, instead of the
    ''' Telerik event args.
    ''' </summary>
    Public Shadows Event SelectedIndexChanged(sender As Object, newText As String, newValue As String)

    Private Sub base_SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs) Handles MyBase.SelectedIndexChanged
        RaiseEvent SelectedIndexChanged(sender, e.Text, e.Value)
    End Sub
    Public Sub Reset()
        ClearSelection()
        Text = String.Empty
        Items.Clear()
        ' Rebuilt here so that a Reset after changing Owner, IncludeGlobal or DisableItems queries
        ' with the new values.
        WebServiceSettings.Method = AccessControlHandler.GetHandlerMethod("GetUsers", Owner, False, IncludeGlobal, DisableItems, Nothing)
    End Sub
End Class
