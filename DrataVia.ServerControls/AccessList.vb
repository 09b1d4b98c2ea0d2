' Hosts an access control supplied by AccessControlProviders inside a div and passes its own
' settings down to it. The first use of myControl builds the child, copies every setting plus
' size, CSS class and a derived ID onto it, and adds it as Controls(0). The Load handler forces
' that build, so settings must be assigned before Load to reach the child. SelectedValues and
' Initialize just forward to the child.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.AccessManagement
Imports DrataVia.Providers

Public Class AccessList
    Inherits WebControl
    Implements INamingContainer

#Region "Properties"
    ''' <summary>
    ''' These settings are read only when myControl builds the child, so a value changed after that
    ''' is never copied across.
    ''' </summary>
    Private _Owner As Integer
    Public Property Owner As Integer
        Get
            Return _Owner
        End Get
        Set(value As Integer)
            _Owner = value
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

    Private _AdmMode As Boolean
    Public Property AdmMode As Boolean
        Get
            Return _AdmMode
        End Get
        Set(value As Boolean)
            _AdmMode = value
        End Set
    End Property

    Private _MaxResults As Integer
    Public Property MaxResults As Integer
        Get
            Return _MaxResults
        End Get
        Set(value As Integer)
            _MaxResults = value
        End Set
    End Property

    Private _EnableUser As Boolean
    Public Property EnableUser As Boolean
        Get
            Return _EnableUser
        End Get
        Set(value As Boolean)
            _EnableUser = value
        End Set
    End Property

    Private _EnableRole As Boolean
    Public Property EnableRole As Boolean
        Get
            Return _EnableRole
        End Get
        Set(value As Boolean)
            _EnableRole = value
        End Set
    End Property

    Private _EnableRoleGroup As Boolean
    Public Property EnableRoleGroup As Boolean
        Get
            Return _EnableRoleGroup
        End Get
        Set(value As Boolean)
            _EnableRoleGroup = value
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

    Private _EmptyMessage As String
    Public Property EmptyMessage As String
        Get
            Return _EmptyMessage
        End Get
        Set(value As String)
            _EmptyMessage = value
        End Set
    End Property

    ''' <summary>
    ''' The child is built only while Controls is empty, so the settings are copied once per
    ''' instance. After that the property returns whatever sits at Controls(0), which relies on the
    ''' access control being the first child. An ID of "Acl1" gives the child "ACL_Acl1".
    ''' </summary>
    Private ReadOnly Property myControl As AccessControlBase
        Get
            If (Me.Controls.Count = 0) Then
                Dim udc As AccessControlBase = AccessControlProviders.GetAccessListControl()
                If udc Is Nothing Then
                    ' Controls stays empty after this throw, so each later access to myControl
                    ' retries the lookup and throws again.
                    Throw New NotImplementedException("No registration controls registered on the environment !")
                End If
                udc.AdmMode = Me.AdmMode
                udc.DisableItems = Me.DisableItems
                udc.EnableRole = Me.EnableRole
                udc.EnableRoleGroup = Me.EnableRoleGroup
                udc.EnableUser = Me.EnableUser
                udc.IncludeGlobal = Me.IncludeGlobal
                udc.MaxResults = Me.MaxResults
                udc.Owner = Me.Owner
                udc.Width = MyBase.Width
                udc.Height = MyBase.Height
                udc.CSSClass = MyBase.CssClass
                udc.EmptyMessage = Me.EmptyMessage
                udc.ID = "ACL_" & Me.ID
                Me.Controls.Add(udc)
            End If
            Return Me.Controls(0)
        End Get
    End Property

#End Region

#Region "Events"

    Private Sub AccessList_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The value is unused; reading myControl is what builds and adds the child during Load.
        Dim tempID = myControl.ID
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' There is no local storage here, so reading or writing this also creates the child if Load
    ''' has not run yet.
    ''' </summary>
    Public Property SelectedValues As String
        Get
            Return myControl.SelectedValues
        End Get
        Set(value As String)
            myControl.SelectedValues = value
        End Set
    End Property

    Public Sub Initialize()
        myControl.Initialize()
    End Sub

#End Region

    ''' <summary>
    ''' Makes the outer element a div instead of WebControl's default span.
    ''' </summary>
    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Div
        End Get
    End Property

    Public Overrides Sub RenderBeginTag(writer As HtmlTextWriter)
        ' The class has to be set before the base writes the tag, or it would not land on the
        ' div. The page's own CssClass is kept beside it in the same attribute.
        Dim pageClass As String = MyBase.CssClass
        ' A CssClass of "narrow" gives the div "wf-accesslist narrow", and an empty one gives just
        ' "wf-accesslist".
        MyBase.CssClass = If(String.IsNullOrEmpty(pageClass), "wf-accesslist", "wf-accesslist " & pageClass)
        Try
            MyBase.RenderBeginTag(writer)
        Finally
            ' Restoring in Finally keeps the prefix out of the stored CssClass even if the base
            ' throws, so a second render does not add it twice.
            MyBase.CssClass = pageClass
        End Try
    End Sub

End Class
