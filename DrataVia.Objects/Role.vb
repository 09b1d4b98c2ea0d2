' Represents a role row in WFROL_ROLE behind the IRole interface, with flags, an owner number and
' a Guid string alongside the numeric Id. Users and RoleGroups are many-to-many links that the DMP
' mapper resolves through the WFRUS_ROLE_USERS and WFRGR_ROLE_GROUP_ROLES join tables, with
' UserBase and RoleGroup as the types on the far side. Each new instance gets a fresh Guid in its
' constructor, while equality and hashing rest on Id.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Objects.Interfaces

''' <summary>
''' This code built from a generated POCO class. (You can regenerate the class from the database by running the DMP Tool and selecting the regeneration option.)
''' </summary>
<Serializable()> _
   <DMPTableClass("WFFramework", "WFROL_ROLE")> _
   Public Class Role
       Implements DrataVia.Objects.Interfaces.IRole

	Private _Guid As String
	Private _Name As String
	Private _Id As Integer
	Private _Enabled As Boolean
	Private _SystemRole As Boolean
	Private _WinRole As Boolean
	Private _Owner As Integer
	''' <summary>
	''' Both link lists start as Nothing and stay that way until they are assigned, so callers must
	''' check for Nothing before enumerating them.
	''' </summary>
	Private _Users As IList(Of IUserBase)
	Private _RoleGroups As IList(Of IRoleGroup)
	<DMPIdProperty("ROL_N_ID")> _
       Public Overridable Property Id() As Integer Implements IRole.Id
		Get
			Return Me._Id
		End Get
		Set(ByVal value As Integer)
               Me._Id = value
		End Set
	End Property
	<DMPProperty("ROL_C_GUID", 36)> _
       Public Overridable Property Guid() As String Implements IRole.Guid
           Get
               Return Me._Guid.ReturnValue()
           End Get
           Set(ByVal value As String)
               Me._Guid = value.ReturnValue()
           End Set
       End Property
	<DMPProperty("ROL_C_NAME")> _
       Public Overridable Property Name() As String Implements IRole.Name
		Get
			Return Me._Name.ReturnValue()
		End Get
		Set(ByVal Value As String)
			Me._Name = Value.ReturnValue()
		End Set
	End Property
	<DMPProperty("ROL_B_ENABLED")> _
       Public Overridable Property Enabled() As Boolean Implements IRole.Enabled
		Get
			Return Me._Enabled
		End Get
		Set(ByVal Value As Boolean)
			Me._Enabled = Value
		End Set
	End Property
	<DMPProperty("ROL_B_SYSTEMROLE")> _
       Public Overridable Property SystemRole() As Boolean Implements IRole.SystemRole
		Get
			Return Me._SystemRole
		End Get
		Set(ByVal Value As Boolean)
			Me._SystemRole = Value
		End Set
	End Property
	<DMPProperty("ROL_B_WINROLE")> _
       Public Overridable Property WinRole() As Boolean Implements IRole.WinRole
		Get
			Return Me._WinRole
		End Get
		Set(ByVal Value As Boolean)
			Me._WinRole = Value
		End Set
	End Property
	<DMPProperty("ROL_N_OWNER")> _
       Public Overridable Property Owner() As Integer Implements IRole.Owner
		Get
			Return Me._Owner
		End Get
		Set(ByVal Value As Integer)
			Me._Owner = Value
		End Set
	End Property
       <DMPManyToMany(GetType(UserBase), "RUS_N_ROL_N_ID", "RUS_N_USR_N_ID", "WFRUS_ROLE_USERS", DMPCascade.none, True, False)> _
       Public Overridable Property Users() As IList(Of IUserBase) Implements IRole.Users
           Get
               Return Me._Users
           End Get
           Set(ByVal Value As IList(Of IUserBase))
               Me._Users = Value
           End Set
       End Property
       ''' <summary>
       ''' The first column named belongs to this role's side of the join table. RoleGroup's Roles
       ''' mapping lists the same two RGR columns in swapped order.
       ''' </summary>
       <DMPManyToMany(GetType(RoleGroup), "RGR_N_ROL_N_ID", "RGR_N_RGR_N_ID", "WFRGR_ROLE_GROUP_ROLES", DMPCascade.none, True, False)> _
       Public Overridable Property RoleGroups() As IList(Of IRoleGroup) Implements IRole.RoleGroups
           Get
               Return Me._RoleGroups
           End Get
           Set(ByVal value As IList(Of IRoleGroup))
               Me._RoleGroups = value
           End Set
       End Property

       Public Sub New()
           ' System.Guid.NewGuid.ToString gives a 36-character string in its default format, which
           ' fits the 36 set on ROL_C_GUID. Each construction produces a different value.
           Me.Guid = System.Guid.NewGuid.ToString()
       End Sub
	''' <summary>
	''' Equality and hash use Id only, so new roles still at Id 0 all compare equal even though
	''' their Guids differ. Anything that is not a Role, including Nothing, compares unequal.
	''' </summary>
	Public Overrides Function Equals(ByVal obj As Object) As Boolean Implements IRole.Equals
		Dim other As DrataVia.Objects.Role = TryCast(obj, DrataVia.Objects.Role)
		Return (other IsNot Nothing AndAlso Me.Id = other.Id)
	End Function
	Public Overrides Function GetHashCode() As Integer
		Return Me.Id
	End Function

   End Class
