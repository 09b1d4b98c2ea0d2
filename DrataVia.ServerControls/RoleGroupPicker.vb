' A Telerik combo box that lists role groups, loaded on demand from the access-control handler and
' filtered by owner, admin mode, global inclusion and disabled items. Load calls Initialize, which
' sets up paging, caching, messages and render mode, and builds the handler method string from
' those filters. Reset clears the box and rebuilds that string. Setting a numeric SelectedValue
' looks up the group and seeds it as the only item. The filters are kept in a custom view-state
' array.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports DrataVia.AccessManagement

Public Class RoleGroupPicker
    Inherits RadComboBox
    Implements INamingContainer

#Region "Properties"

    Private _Glossary As New LocalGlossary()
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

    ''' <summary>
    ''' Width and Height pass straight through to the base, but Initialize resets Height to 150
    ''' pixels on every Load.
    ''' </summary>
    Public Shadows Property Width As Unit
        Get
            Return MyBase.Width
        End Get
        Set(value As Unit)
            MyBase.Width = value
        End Set
    End Property

    Public Shadows Property Height As Unit
        Get
            Return MyBase.Height
        End Get
        Set(value As Unit)
            MyBase.Height = value
        End Set
    End Property

    ''' <summary>
    ''' This is nullable so that "not set" can be told apart from False; when it is unset,
    ''' Initialize shows the more-results box.
    ''' </summary>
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

    Public Shadows Sub ClearSelection()
        MyBase.ClearSelection()
    End Sub

    Public Overrides Property Visible As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' When nothing is chosen, callers get "0" instead of an empty string.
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
            Dim myRoleGroup As IRoleGroup
            ' A numeric ID replaces all items with one entry for that group, so the selection
            ' shows without a request to the handler. If the group is not found, the box is left
            ' empty but the value is still assigned.
            If (Not (String.IsNullOrEmpty(value))) AndAlso (IsNumeric(value)) Then
                MyBase.Items.Clear()
                myRoleGroup = RoleManager.RoleGroupManagement.GetRoleGroup(CInt(value))
                If (myRoleGroup IsNot Nothing) Then
                    ' Add the value
                    MyBase.Items.Add(New RadComboBoxItem(GetRoleGroupText(myRoleGroup), CStr(myRoleGroup.Id)))
                    SelectedIndex = 0
                End If
                MyBase.SelectedValue = value
            Else
                MyBase.SelectedValue = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' A group with Owner -1 shows its name alone. Otherwise the owner's name follows in brackets,
    ''' e.g. "Editors [North]". The bare name is used when the owner lookup returns Nothing.
    ''' </summary>
    Private Function GetRoleGroupText(ByVal roleInfo As IRoleGroup) As String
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
    ''' Maps onto ItemsPerRequest, the number of items the box asks the handler for in each request.
    ''' </summary>
    Public Shadows Property MaxResults As Integer
        Get
            Return MyBase.ItemsPerRequest
        End Get
        Set(value As Integer)
            MyBase.ItemsPerRequest = value
        End Set
    End Property

#End Region

#Region "State Management"

    ''' <summary>
    ''' Reads the same slots that SaveViewState writes: slot 0 is the base state and slots 1 to 6
    ''' are the settings. The two methods must change together or values land in the wrong fields.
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
        MyBase.LoadViewState(myState(0))
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' Dim myState(7) gives eight slots, 0 to 7; slot 7 is written as Nothing and never read
        ' back.
        Dim myState(7) As Object

        myState(0) = MyBase.SaveViewState()
        myState(1) = _Owner
        myState(2) = _AdmMode
        myState(3) = _IncludeGlobal
        myState(4) = _ShowItemCount
        myState(5) = _RenderStyle
        myState(6) = _DisableItems
        myState(7) = Nothing

        Return myState
    End Function

#End Region

#Region "Methods"
    Public Sub Initialize()
        EmptyMessage = _Glossary.GetText("selrolegroup", Nothing)
        EnableLoadOnDemand = True
        EnableVirtualScrolling = True
        MyBase.Height = Unit.Pixel(150)
        If (ShowItemCount.HasValue) Then
            ShowMoreResultsBox = ShowItemCount
        Else
            ShowMoreResultsBox = True
        End If

        EnableItemCaching = True
        LoadingMessage = _Glossary.GetText("loading", Nothing)
        ' The method string carries the filter values current at this call. Filters changed after
        ' Load take effect only after Reset or another Initialize call.
        WebServiceSettings.Method = AccessControlHandler.GetHandlerMethod("GetRoleGroups", Owner, AdmMode, IncludeGlobal, DisableItems, Nothing)
        WebServiceSettings.Path = "/AccessControlHandler.axd"

        If Not (String.IsNullOrWhiteSpace(RenderStyle)) Then
            ' "HTML5" selects Lightweight rendering, any other non-blank value selects Classic,
            ' and a blank or missing value selects Auto.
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

    Private Sub RoleGroupPicker_Load(sender As Object, e As EventArgs) Handles Me.Load
        Initialize()
    End Sub

    ''' <summary>
    ''' Shadows the Telerik event with a signature that carries only the new text and value.
    ''' </summary>
    Public Shadows Event SelectedIndexChanged(ByVal sender As Object, ByVal newText As String, ByVal newValue As String)

    Private Sub base_SelectedIndexChanged(ByVal sender As Object, ByVal e As RadComboBoxSelectedIndexChangedEventArgs) Handles MyBase.SelectedIndexChanged
        RaiseEvent SelectedIndexChanged(sender, e.Text, e.Value)
    End Sub

    ''' <summary>
    ''' Also drops any item seeded by SelectedValue, then rebuilds the handler method so later
    ''' requests use the current Owner and filters.
    ''' </summary>
    Public Sub Reset()
        Me.ClearSelection()
        MyBase.Text = String.Empty
        MyBase.Items.Clear()
        WebServiceSettings.Method = AccessControlHandler.GetHandlerMethod("GetRoleGroups", Owner, AdmMode, IncludeGlobal, DisableItems, Nothing)
    End Sub

#End Region

End Class
