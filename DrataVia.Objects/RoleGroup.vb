Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Objects.Interfaces

''' <summary>
''' This code built from a generated POCO class. (You can regenerate the class from the database by running the DMP Tool and selecting the regeneration option.)
''' </summary>
<Serializable()> _
   <DMPTableClass("WFFramework", "WFRGP_ROLE_GROUP")> _
   Public Class RoleGroup
       Implements IRoleGroup

	Private _Guid As String
	Private _Name As String
	Private _Id As Integer
	Private _Enabled As Boolean
	Private _Owner As Integer
       Private _Roles As IList(Of IRole)
	Private _Users As IList(Of IUserBase)
	<DMPIdProperty("RGP_N_ID")> _
       Public Overridable Property Id() As Integer Implements IRoleGroup.Id
		Get
			Return Me._Id
		End Get
		Set(ByVal value As Integer)
               Me._Id = value
		End Set
       End Property
       <DMPProperty("RGP_C_GUID", 36)> _
       Public Overridable Property Guid() As String Implements IRoleGroup.Guid
           Get
               Return Me._Guid.ReturnValue()
           End Get
           Set(ByVal value As String)
               Me._Guid = value.ReturnValue()
           End Set
       End Property
       <DMPProperty("RGP_C_NAME", 50)> _
       Public Overridable Property Name() As String Implements IRoleGroup.Name
		Get
               Return Me._Name.ReturnValue()
		End Get
		Set(ByVal Value As String)
               Me._Name = Value.ReturnValue()
		End Set
	End Property
	<DMPProperty("RGP_B_ENABLED")> _
       Public Overridable Property Enabled() As Boolean Implements IRoleGroup.Enabled
		Get
			Return Me._Enabled
		End Get
		Set(ByVal Value As Boolean)
			Me._Enabled = Value
		End Set
	End Property
	<DMPProperty("RGP_N_OWNER")> _
       Public Overridable Property Owner() As Integer Implements IRoleGroup.Owner
		Get
			Return Me._Owner
		End Get
		Set(ByVal Value As Integer)
			Me._Owner = Value
		End Set
	End Property

       ''' <summary>
       ''' Shares WFRGR_ROLE_GROUP_ROLES with Role.RoleGroups, columns in swapped order; keep both
       ''' attributes in step. Nothing until a list is assigned.
       ''' </summary>
       <DMPManyToMany(GetType(Role), "RGR_N_RGR_N_ID", "RGR_N_ROL_N_ID", "WFRGR_ROLE_GROUP_ROLES", DMPCascade.none, False, False)> _
       Public Overridable Property Roles() As IList(Of IRole) Implements DrataVia.Objects.Interfaces.IRoleGroup.Roles
           Get
               Return Me._Roles
           End Get
           Set(ByVal Value As IList(Of IRole))
               Me._Roles = Value
           End Set
       End Property

       ''' <summary>
       ''' Like Roles, starts as Nothing; assign a list before adding users.
       ''' </summary>
       <DMPManyToMany(GetType(UserBase), "RGU_N_RGR_N_ID", "RGU_N_USR_N_ID", "WFRGU_ROLE_GROUP_USERS", DMPCascade.none, True, False)>
        Public Overridable Property Users() As IList(Of IUserBase) Implements DrataVia.Objects.Interfaces.IRoleGroup.Users
           Get
               Return Me._Users
           End Get
           Set(ByVal Value As IList(Of IUserBase))
               Me._Users = Value
           End Set
       End Property

       ''' <summary>
       ''' Fresh 36-character GUID string per new group, matching the 36 given with RGP_C_GUID; a
       ''' value set later through Guid replaces it.
       ''' </summary>
       Public Sub New()
           Me.Guid = System.Guid.NewGuid.ToString()
       End Sub
       ''' <summary>
       ''' Compares Id only, so groups still at Id 0 compare equal despite distinct Guids. Anything
       ''' that is not a RoleGroup, including Nothing, compares unequal. Changing Id while the
       ''' group is in a hash-based collection breaks lookups.
       ''' </summary>
       Public Overrides Function Equals(ByVal obj As Object) As Boolean Implements IRoleGroup.Equals
           Return TypeOf obj Is DrataVia.Objects.RoleGroup AndAlso (Me.Id = CType(obj, DrataVia.Objects.RoleGroup).Id)
       End Function
       Public Overrides Function GetHashCode() As Integer
           Return Me.Id
       End Function

   End Class
