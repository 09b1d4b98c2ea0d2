' Abstract provider contract for checking role lists, either for the current context or for a
' named user, with or without an explicit delimiter. It also resolves an access list to names or
' user ids and sets dynamic roles. Overridable properties give defaults: text formats for roles,
' role groups and users, a priority of 1 and no picker control, so a subclass overrides only what
' differs.
Imports System.ComponentModel.Composition


''' <summary>
''' InheritedExport makes each subclass discoverable by MEF composition under this base type without
''' its own Export attribute.
''' </summary>
<Serializable()>
<InheritedExport()>
Public MustInherit Class AccessControlProviderBase

    Public MustOverride Function IsInRoles(ByVal RoleList As String) As Boolean
    Public MustOverride Function IsInRoles(ByVal RoleList As String, ByVal Delimiter As Char) As Boolean
    Public MustOverride Function IsInAllRoles(ByVal RoleList As String) As Boolean
    Public MustOverride Function IsInAllRoles(ByVal RoleList As String, ByVal Delimiter As Char) As Boolean
    Public MustOverride Function IsUserInRoles(ByVal username As String, ByVal RoleList As String) As Boolean
    Public MustOverride Function IsUserInRoles(ByVal username As String, ByVal RoleList As String, ByVal Delimiter As Char) As Boolean
    Public MustOverride Function IsUserInAllRoles(ByVal username As String, ByVal RoleList As String) As Boolean
    Public MustOverride Function IsUserInAllRoles(ByVal username As String, ByVal RoleList As String, ByVal Delimiter As Char) As Boolean
    Public MustOverride Function GetListNames(accessList As String) As IEnumerable(Of String)
    Public MustOverride Function GetUserIds(accessList As String) As IEnumerable(Of Integer)
    Public MustOverride Sub SetDynamicRoles(accessList As String)
    Public MustOverride Function GetCurrentDynamicRole() As String

    ''' <summary>
    ''' Used as String.Format patterns, the defaults turn role 3 into 3, role group 12 into p12 and
    ''' user 7 into u7.
    ''' </summary>
    Public Overridable ReadOnly Property RoleFormat As String
        Get
            Return "{0}"
        End Get
    End Property

    Public Overridable ReadOnly Property RoleGroupFormat As String
        Get
            Return "p{0}"
        End Get
    End Property

    Public Overridable ReadOnly Property UserFormat As String
        Get
            Return "u{0}"
        End Get
    End Property

    Public Overridable ReadOnly Property ControlPriority As Integer
        Get
            Return 1
        End Get
    End Property

    Public Overridable ReadOnly Property AccessControl As AccessControlBase
        Get
            Return Nothing
        End Get
    End Property

End Class
