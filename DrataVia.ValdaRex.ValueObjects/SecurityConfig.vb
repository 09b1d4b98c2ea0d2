''' <summary>
''' The SecurityConfig object holds modules configurations for SecurityFramework and DynamicSets modules
''' </summary>
<Serializable()> _
Public Class SecurityConfig

    ''' <summary>
    ''' The defaults are cookies and session on, Enabled off through its field initializer, and an
    ''' empty role group list. _DynSetIds is not created here, so DynamicSetIds returns Nothing
    ''' until it is assigned.
    ''' </summary>
    Public Sub New()
        _UseCookies = True
        _UseSession = True
        _RoleGroupIds = New List(Of Integer)
    End Sub

    Private _UseCookies As Boolean
    Private _UseSession As Boolean
    Private _Enabled As Boolean = False
    Private _RoleGroupIds As List(Of Integer)
    Private _DynSetIds As List(Of Integer)

    Public Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    Public Property UseCookies As Boolean
        Get
            Return _UseCookies
        End Get
        Set(ByVal value As Boolean)
            _UseCookies = value
        End Set
    End Property

    Public Property UseSession As Boolean
        Get
            Return _UseSession
        End Get
        Set(ByVal value As Boolean)
            _UseSession = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored list itself, so adding to or removing from it changes this
    ''' object's list.
    ''' </summary>
    Public Property DynamicSetIds As List(Of Integer)
        Get
            Return _DynSetIds
        End Get
        Set(ByVal value As List(Of Integer))
            _DynSetIds = value
        End Set
    End Property

End Class
