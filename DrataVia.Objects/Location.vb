Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' This code built from a generated POCO class. (You can regenerate the class from the database by running the DMP Tool and selecting the regeneration option.)
''' </summary>
<Serializable()> _
   <DMPTableClass("WFFramework", "WFLOC_LOCATION")> _
   Public Class Location
	Private _Name As String
	Private _Id As Integer
	Private _TimeZone As Integer
	<DMPIdProperty("LOC_N_ID")> _
       Public Overridable Property Id() As Integer
		Get
			Return Me._Id
		End Get
		Set(ByVal value As Integer)
			Me._Id = value
		End Set
	End Property
	<DMPProperty("LOC_C_NAME", 50)> _
       Public Overridable Property Name() As String
		Get
			Return Me._Name.ReturnValue()
		End Get
		Set(ByVal Value As String)
			Me._Name = Value.ReturnValue()
		End Set
	End Property
	<DMPProperty("LOC_N_TIMEZONE")> _
       Public Overridable Property TimeZone() As Integer
		Get
			Return Me._TimeZone
		End Get
		Set(ByVal Value As Integer)
			Me._TimeZone = Value
		End Set
	End Property
	Public Sub New()
	End Sub
	''' <summary>
	''' Writes the field directly, so unlike the Name setter this skips ReturnValue.
	''' </summary>
	Public Sub New(LocationId As Integer, LocationName As String)
		Me.Id = LocationId
		Me._Name = LocationName
	End Sub
	''' <summary>
	''' Equality rests on Id alone; Nothing or a non-Location argument returns False, and
	''' records still at Id 0 all compare equal.
	''' </summary>
	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		Return TypeOf obj Is DrataVia.Objects.Location AndAlso (Me.Id = CType(obj, DrataVia.Objects.Location).Id)
	End Function
	''' <summary>
	''' Keyed on Id like Equals; changing Id while the record sits in a hash-based set makes it
	''' unfindable.
	''' </summary>
	Public Overrides Function GetHashCode() As Integer
		Return Me.Id
	End Function
End Class
