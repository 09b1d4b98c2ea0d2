Imports System.Collections.Generic
Imports DrataVia.Objects.Interfaces
Imports DrataVia.Library
Imports DrataVia.DataMapper.DMPAttributes
''' <summary>
''' Rows of WFUSR_USER, also reachable through IUserBase. Equality and hashing go by Id, not by
''' Guid or Login.
''' </summary>
<Serializable()> _
<DMPTableClass("WFFramework", "WFUSR_USER")> _
Public Class UserBase
  Implements IUserBase

#Region "Member Variables"

  Private _Guid As [String]
  Private _Login As [String]
  Private _WinLogon As [String]
  Private _Email As [String]
  Private _Id As Int32
  Private _RoleGroups As IList(Of IRoleGroup)
  Private _Roles As IList(Of IRole)

#End Region

#Region "Constructor"

  Public Sub New()
    ' Every instance made with New gets a fresh GUID, and it passes through the Guid setter and
    ' so through ReturnValue. Guid.ToString gives 32 hex digits plus 4 hyphens, which is 36
    ' characters and exactly the USR_C_GUID width.
    Me.Guid = System.Guid.NewGuid.ToString
  End Sub

#End Region


#Region "IUserBase Implementation"
  
  ''' <summary>
  ''' Id stays 0 until it is set, so users whose Id was never set all compare equal.
  ''' </summary>
  <DMPIdProperty("USR_N_ID", 0, False)> _
  Public Overridable Property Id() As Int32 Implements IUserBase.Id
    Get
      Return Me._Id
    End Get
    Set(ByVal value As Int32)
      Me._Id = value
    End Set
  End Property

  ''' <summary>
  ''' A universally unique identifier used to pass foreign keys around 
  ''' between data repositories.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <DMPProperty("USR_C_GUID", 36, Nothing, False, False)> _
  Public Overridable Property Guid() As [String] Implements IUserBase.Guid
    Get
      Return _Guid.ReturnValue
    End Get
    Set(ByVal value As [String])
      _Guid = value.ReturnValue
    End Set
  End Property

  ''' <summary>
  ''' The user login for the user.
  ''' It is also the key that is used to get the user object.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <DMPProperty("USR_C_LOGIN", 120, Nothing, True, False)> _
  Public Overridable Property Login() As [String] Implements IUserBase.Login
    Get
      Return _Login.ReturnValue
    End Get
    Set(ByVal value As [String])
      _Login = value.ReturnValue
    End Set
  End Property

  ''' <summary>
  ''' If the user derives his/her login from the the Windows Logon, 
  ''' this is the value.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <DMPProperty("USR_C_WINLOGON", 120, Nothing, True, False)> _
  Public Overridable Property WinLogon() As [String] Implements IUserBase.WinLogon
    Get
      Return _WinLogon.ReturnValue
    End Get
    Set(ByVal value As [String])
      _WinLogon = value.ReturnValue
    End Set
  End Property

  ''' <summary>
  ''' The user's email address
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks>The email address is used primarily as a key for email-based
  '''  workflow</remarks>
  <DMPProperty("USR_C_EMAIL", 250, Nothing, False, False)> _
  Public Overridable Property Email() As [String] Implements IUserBase.Email
    Get
      Return _Email.ReturnValue
    End Get
    Set(ByVal value As [String])
      _Email = value.ReturnValue
    End Set
  End Property

  ''' <summary>
  ''' The Groups the user belongs to.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <DMPManyToMany(GetType(RoleGroup), "RGU_N_USR_N_ID", "RGU_N_RGR_N_ID", _
    "WFRGU_ROLE_GROUP_USERS", DMPCascade.None, True, False)> _
  Public Overridable Property RoleGroups() As IList(Of IRoleGroup) _
    Implements IUserBase.RoleGroups
    Get
      ' This list is filled through the join table WFRGU_ROLE_GROUP_USERS. The attribute names
      ' RoleGroup as the element class, while the list is typed by IRoleGroup.
      Return _RoleGroups
    End Get
    Set(ByVal value As IList(Of IRoleGroup))
      _RoleGroups = value

    End Set
  End Property

  ''' <summary>
  ''' The roles the user has been assigned.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <DMPManyToMany(GetType(Role), "RUS_N_USR_N_ID", "RUS_N_ROL_N_ID", _
    "WFRUS_ROLE_USERS", DMPCascade.None, True, False)> _
  Public Overridable Property Roles() As IList(Of IRole) _
    Implements IUserBase.Roles
    Get
      ' This list is filled through the join table WFRUS_ROLE_USERS. The attribute names Role as
      ' the element class, while the list is typed by IRole.
      Return _Roles
    End Get
    Set(ByVal value As IList(Of IRole))
      _Roles = value

    End Set
  End Property

#End Region

#Region "Object Overrides"

  ''' <summary>
  ''' Because this also implements IUserBase.Equals, calls made through the interface get the same
  ''' Id comparison. Anything that is not a UserBase, including Nothing, compares unequal.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean Implements IUserBase.Equals

    Dim other As UserBase = TryCast(obj, UserBase)
    If other IsNot Nothing AndAlso Me.Id = other.Id Then
      Return True
    Else
      Return False
    End If

  End Function
  ''' <summary>
  ''' The hash is the Id, which keeps it consistent with Equals.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    Return Me.Id

  End Function

#End Region
 
End Class
