' Holds one role's id, name and GUID, which are fixed when it is constructed, together with
' mapping decisions that can be changed later: whether to create the role new, an existing id, and
' the id it ends up mapped to. Equality and hashing use only RoleId. Two instances with different
' names or mapping state therefore count as the same entry in sets and dictionary keys.
Namespace DEVOPS
   <Serializable>
   Public Class RoleMappingInfo
      Private _RoleId As Integer
      Private _RoleName As String
      Private _RoleGUID As String
      Private _CreateNew As Boolean
      Private _ExistingId As Integer
      Private _MappedId As Integer

      Public ReadOnly Property RoleId As Integer
         Get
            Return _RoleId
         End Get
      End Property

      Public ReadOnly Property RoleName As String
         Get
            Return _RoleName
         End Get
      End Property

      Public ReadOnly Property RoleGUID As String
         Get
            Return _RoleGUID
         End Get
      End Property

      Public Property CreateNew As Boolean
         Get
            Return _CreateNew
         End Get
         Set(value As Boolean)
            _CreateNew = value
         End Set
      End Property

      Public Property ExistingId As Integer
         Get
            Return _ExistingId
         End Get
         Set(value As Integer)
            _ExistingId = value
         End Set
      End Property

      Public Property MappedId As Integer
         Get
            Return _MappedId
         End Get
         Set(value As Integer)
            _MappedId = value
         End Set
      End Property

      Public Sub New(id As Integer, name As String, guid As String)
         _RoleId = id
         _RoleName = name
         _RoleGUID = guid
      End Sub

      ''' <summary>
      ''' Matches any RoleMappingInfo that has the same RoleId. Nothing, or an object of another
      ''' type, gives False.
      ''' </summary>
      Public Overrides Function Equals(obj As Object) As Boolean
         Dim other As RoleMappingInfo = TryCast(obj, RoleMappingInfo)
         Return other IsNot Nothing AndAlso other.RoleId = RoleId
      End Function

      ''' <summary>
      ''' Returns the id itself so that hash codes agree with Equals. For example, two instances
      ''' with RoleId 7 both hash to 7.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
         Return RoleId
      End Function
   End Class
End Namespace
