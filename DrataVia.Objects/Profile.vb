' Holds one profile record per user in WFPRF_PROFILE, keyed by UserId. It keeps the names and the
' values of the profile properties as two strings and stores LastUpdate as an optional timestamp.
Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' This code built from a generated POCO class. (You can regenerate the class from the database by running the DMP Tool and selecting the regeneration option.)
''' </summary>
<Serializable()> _
   <DMPTableClass("WFFramework", "WFPRF_PROFILE")> _
   Public Class Profile
	Private _PropertyNames As String
	Private _PropertyValues As String
	Private _UserId As Integer
	Private _LastUpdate As Nullable(Of DateTime)
	Public Sub New()
	End Sub
	<DMPIdProperty("PRF_N_USR_N_ID", 0, True)> _
       Public Overridable Property UserId() As Integer
		Get
			Return Me._UserId
		End Get
		Set(ByVal value As Integer)
			Me._UserId = value
		End Set
	End Property
	<DMPProperty("PRF_C_PROPERTYNAMES")> _
       Public Overridable Property PropertyNames() As String
		Get
			' Both strings go through ReturnValue on read and on write. Nothing here checks that
			' the names string and the values string correspond to each other.
			Return Me._PropertyNames.ReturnValue()
		End Get
		Set(ByVal Value As String)
			Me._PropertyNames = Value.ReturnValue()
		End Set
	End Property
	<DMPProperty("PRF_C_PROPERTYVALUES")> _
       Public Overridable Property PropertyValues() As String
		Get
			Return Me._PropertyValues.ReturnValue()
		End Get
		Set(ByVal Value As String)
			Me._PropertyValues = Value.ReturnValue()
		End Set
	End Property
	<DMPProperty("PRF_D_LASTUPDATE")> _
       Public Overridable Property LastUpdate() As Nullable(Of DateTime)
		Get
			Return Me._LastUpdate
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			Me._LastUpdate = Value
		End Set
	End Property
	''' <summary>
	''' Equality rests on UserId alone, and the argument is cast to Profile first. GetHashCode
	''' returns the same UserId, so hashing agrees with Equals.
	''' </summary>
	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		Return (Me.UserId = CType(obj, DrataVia.Objects.Profile).UserId)
	End Function
	Public Overrides Function GetHashCode() As Integer
		Return Me.UserId
	End Function
End Class
