' A Telerik combo box for choosing a role, loaded on demand from the access-control handler and
' filtered by owner, admin mode, global inclusion, disabled items and included items. Initialize
' runs at Load and builds the handler method string from those filters along with paging, caching,
' messages and render mode. Reset clears the box and rebuilds that string. Assigning a numeric
' SelectedValue seeds the box with that single role. The filters travel in a nine-slot view-state
' array.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports DrataVia.AccessManagement

Public Class RolePicker
    Inherits RadComboBox
    Implements INamingContainer

    ''' <summary>
    ''' IncludeItems starts as an empty string, so it reaches GetHandlerMethod as empty rather than
    ''' Nothing unless a caller sets Nothing.
    ''' </summary>
    Public Sub New()
        IncludeItems = String.Empty
    End Sub

#Region "Properties"

    Private _Glossary As New LocalGlossary
    Private _Owner As Integer
    Public Property Owner As Integer
        Get
            Return _Owner
        End Get
        Set(value As Integer)
            _Owner = value
        End Set
    End Property

    Private _AdmMode As Boolean
    Public Property AdmMode As Boolean
        Get
            Return _AdmMode
        End Get
        Set(value As Boolean)
            _AdmMode = value
        End Set
    End Property

    Private _IncludeGlobal As Boolean
    Public Property IncludeGlobal As Boolean
        Get
            Return _IncludeGlobal
        End Get
        Set(value As Boolean)
            _IncludeGlobal = value
        End Set
    End Property

    Private _ShowItemCount As Boolean?
    Public Property ShowItemCount As Boolean?
        Get
            Return _ShowItemCount
        End Get
        Set(value As Boolean?)
            _ShowItemCount = value
        End Set
    End Property

    Private _RenderStyle As String
    Public Property RenderStyle As String
        Get
            Return _RenderStyle
        End Get
        Set(value As String)
            _RenderStyle = value
        End Set
    End Property

    Private _DisableItems As String
    Public Property DisableItems As String
        Get
            Return _DisableItems
        End Get
        Set(value As String)
            _DisableItems = value
        End Set
    End Property

    ''' <summary>
    ''' This is sent to the handler next to DisableItems; the role-group picker passes Nothing in
    ''' this position.
    ''' </summary>
    Private _IncludeItems As String
    Public Property IncludeItems As String
        Get
            Return _IncludeItems
        End Get
        Set(value As String)
            _IncludeItems = value
        End Set
    End Property

    Public Shadows Property MaxResults As Integer
        Get
            Return MyBase.ItemsPerRequest
        End Get
        Set(value As Integer)
            MyBase.ItemsPerRequest = value
        End Set
    End Property

    ''' <summary>
    ''' Reports "0" instead of an empty string when nothing is selected.
    ''' </summary>
    Public Overrides Property SelectedValue As String
        Get
            If String.IsNullOrEmpty(MyBase.SelectedValue) Then
                Return "0"
            Else
                Return MyBase.SelectedValue
            End If
        End Get
        Set(value As String)
            Dim myRole As IRole
            ' A numeric ID clears the list and adds just that role as the selected item. If
            ' GetRole returns Nothing, the list stays empty and the raw value is still passed to
            ' the base.
            If (Not (String.IsNullOrEmpty(value))) AndAlso (IsNumeric(value)) Then
                MyBase.Items.Clear()
                myRole = RoleManager.RoleManagement.GetRole(CInt(value))
                If (myRole IsNot Nothing) Then
                    ' Add the value
                    MyBase.Items.Add(New RadComboBoxItem(GetRoleText(myRole), CStr(myRole.Id)))
                    SelectedIndex = 0
                End If
                MyBase.SelectedValue = value
            Else
                MyBase.SelectedValue = value
            End If
        End Set
    End Property

#End Region

#Region "State Management"

    ''' <summary>
    ''' Slot order mirrors SaveViewState: slot 0 is the base state and slots 1 to 7 are the
    ''' settings, with IncludeItems in slot 7. Both methods must change in step.
    ''' </summary>
    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim myState As Object()

        myState = savedState
        _Owner = myState(1)
        _AdmMode = myState(2)
        _IncludeGlobal = myState(3)
        _ShowItemCount = myState(4)
        _RenderStyle = myState(5)
        _DisableItems = myState(6)
        _IncludeItems = myState(7)
        MyBase.LoadViewState(myState(0))
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' Nine slots, 0 to 8; slot 8 is always Nothing and LoadViewState does not read it.
        Dim myState(8) As Object

        myState(0) = MyBase.SaveViewState()
        myState(1) = _Owner
        myState(2) = _AdmMode
        myState(3) = _IncludeGlobal
        myState(4) = _ShowItemCount
        myState(5) = _RenderStyle
        myState(6) = _DisableItems
        myState(7) = _IncludeItems
        myState(8) = Nothing

        Return myState
    End Function

#End Region

#Region "Methods"

    Public Shadows Sub Initialize()
        EmptyMessage = _Glossary.GetText("selrole", Nothing)
        EnableLoadOnDemand = True
        EnableVirtualScrolling = True
        ' Each Initialize fixes Height at 150 pixels, replacing any value set earlier.
        MyBase.Height = Unit.Pixel(150)
        ' When ShowItemCount is unset, the more-results box is shown; an explicit value is used as
        ' given.
        If (ShowItemCount.HasValue) Then
            ShowMoreResultsBox = ShowItemCount
        Else
            ShowMoreResultsBox = True
        End If
        EnableItemCaching = True
        LoadingMessage = _Glossary.GetText("loading", Nothing)
        ' Built from the filter values current at this call. Filters changed after Load reach the
        ' handler only after Reset or another Initialize call.
        WebServiceSettings.Method = AccessControlHandler.GetHandlerMethod("GetRoles", Owner, AdmMode, IncludeGlobal, DisableItems, IncludeItems)

        WebServiceSettings.Path = "/AccessControlHandler.axd"

        If Not (String.IsNullOrWhiteSpace(RenderStyle)) Then
            ' "HTML5" gives Lightweight rendering, another non-blank value gives Classic, and a
            ' blank one gives Auto.
            Select Case RenderStyle
                Case "HTML5"
                    Me.RenderMode = RenderMode.Lightweight
                Case Else
                    Me.RenderMode = RenderMode.Classic
            End Select
        Else
            Me.RenderMode = RenderMode.Auto
        End If

    End Sub
#End Region

#Region "Events"

    Private Sub RolePicker_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Initialize()
    End Sub

    ''' <summary>
    ''' Re-exposes selection changes as the new text and value instead of Telerik's event arguments.
    ''' </summary>
    Public Shadows Event SelectedIndexChanged(ByVal sender As Object, ByVal newText As String, ByVal newValue As String)

    Private Sub base_SelectedIndexChanged(ByVal sender As Object, ByVal e As RadComboBoxSelectedIndexChangedEventArgs) Handles MyBase.SelectedIndexChanged
        RaiseEvent SelectedIndexChanged(sender, e.Text, e.Value)
    End Sub

    ''' <summary>
    ''' Empties the selection, the text and any item seeded by SelectedValue, then rebuilds the
    ''' handler method from the current filters.
    ''' </summary>
    Public Shadows Sub Reset()
        Me.ClearSelection()
        MyBase.Text = String.Empty
        MyBase.Items.Clear()
        WebServiceSettings.Method = AccessControlHandler.GetHandlerMethod("GetRoles", Owner, AdmMode, IncludeGlobal, DisableItems, IncludeItems)
    End Sub

#End Region

    ''' <summary>
    ''' Owner -1 gives the bare role name. Otherwise a role "Viewer" with owner "West" gives "Viewer
    ''' [West]", and the bare name is used if the owner is not found.
    ''' </summary>
    Private Function GetRoleText(ByVal roleInfo As IRole) As String
        If roleInfo.Owner = -1 Then
            Return roleInfo.Name
        Else
            Dim ownerInfo As Owner = OwnerManager.GetOwner(roleInfo.Owner)
            If (ownerInfo IsNot Nothing) Then
                Return String.Format("{0} [{1}]", roleInfo.Name, ownerInfo.Name)
            Else
                Return roleInfo.Name
            End If
        End If
    End Function

End Class
