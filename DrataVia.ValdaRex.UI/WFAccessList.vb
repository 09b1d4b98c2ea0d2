' Wraps a shared access-list control in a user control and passes most of its settings straight
' through to it. Only AllowCustom and CustomSelectedItems are kept in this control's own
' ViewState, so they persist across postbacks independently of the inner control. The inner
' control is initialized automatically on the first request only; later re-initialization must
' come from a caller through Initialize.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.WebControls
Imports DrataVia.ServerControls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore.Navigation
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Globalization

Public Class WFAccessList
    Inherits UserControl

    Protected WithEvents CommonAccess As ServerControls.AccessList

    ''' <summary>
    ''' Defaults to True until a value has been set; once stored in ViewState, the setting carries
    ''' over to postbacks of the same page.
    ''' </summary>
    Public Property AllowCustom() As Boolean
        Get
            If (ViewState("AllowCustom") Is Nothing) Then
                Return True
            Else
                Return CBool(ViewState("AllowCustom"))
            End If
        End Get
        Set(ByVal value As Boolean)
            ' StateBag.Add replaces any earlier value under the same key, so setting this
            ' repeatedly is allowed.
            ViewState.Add("AllowCustom", value)
        End Set
    End Property

    ''' <summary>
    ''' This and the following pass-through properties keep no state here: each reads or writes the
    ''' inner control directly, so their values live wherever that control keeps them.
    ''' </summary>
    Public Property Owner() As Integer
        Get
            Return CommonAccess.Owner
        End Get
        Set(ByVal value As Integer)
            CommonAccess.Owner = value
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return CommonAccess.Enabled
        End Get
        Set(ByVal value As Boolean)
            CommonAccess.Enabled = value
        End Set
    End Property

    Public Property EnableUser() As Boolean
        Get
            Return CommonAccess.EnableUser
        End Get
        Set(ByVal value As Boolean)
            CommonAccess.EnableUser = value
        End Set
    End Property

    Public Property AdmMode() As Boolean
        Get
            Return CommonAccess.AdmMode
        End Get
        Set(ByVal value As Boolean)
            CommonAccess.AdmMode = value
        End Set
    End Property

    Public Property IncludeGlobal() As Boolean
        Get
            Return CommonAccess.IncludeGlobal
        End Get
        Set(ByVal value As Boolean)
            CommonAccess.IncludeGlobal = value
        End Set
    End Property

    Public Property EnableRole() As Boolean
        Get
            Return CommonAccess.EnableRole
        End Get
        Set(ByVal value As Boolean)
            CommonAccess.EnableRole = value
        End Set
    End Property

    Public Property EnableRoleGroup() As Boolean
        Get
            Return CommonAccess.EnableRoleGroup
        End Get
        Set(ByVal value As Boolean)
            CommonAccess.EnableRoleGroup = value
        End Set
    End Property

    Public Property DisableItems() As String
        Get
            Return CommonAccess.DisableItems
        End Get
        Set(ByVal value As String)
            CommonAccess.DisableItems = value
        End Set
    End Property

    Public Property MaxResults() As Integer
        Get
            Return CommonAccess.MaxResults
        End Get
        Set(ByVal value As Integer)
            CommonAccess.MaxResults = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing until a dictionary has been set. Because it is stored in ViewState, the
    ''' dictionary is serialized with the page state and comes back as a deserialized copy on
    ''' postback.
    ''' </summary>
    Public Property CustomSelectedItems As Dictionary(Of Integer, List(Of Integer))
        Get
            Return CType(ViewState("CustomSelectedItems"), Dictionary(Of Integer, List(Of Integer)))
        End Get
        Set(value As Dictionary(Of Integer, List(Of Integer)))
            ViewState.Add("CustomSelectedItems", value)
        End Set
    End Property

    Public Property SelectedValues() As String
        Get
            Return CommonAccess.SelectedValues
        End Get
        Set(ByVal value As String)
            CommonAccess.SelectedValues = value
        End Set
    End Property

    ''' <summary>
    ''' Page_Load calls this only on the first request; on postbacks it runs only when a caller
    ''' invokes it, for example after changing settings.
    ''' </summary>
    Public Sub Initialize()
        CommonAccess.Initialize()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Properties assigned before Load, such as from markup, are already in place when the
        ' inner control initializes on the first request.
        If Not IsPostBack Then Initialize()
    End Sub

End Class
