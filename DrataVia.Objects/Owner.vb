Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' This code built from a generated POCO class. (You can regenerate the class from the database by running the DMP Tool and selecting the regeneration option.)
''' </summary>
<Serializable()> _
   <DMPTableClass("WFFramework", "WFOWN_OWNER")> _
   Public Class Owner
	Private _Name As String
	Private _Id As Integer
	<DMPIdProperty("OWN_N_ID", 0, True)> _
       Public Overridable Property Id() As Integer
		Get
			Return Me._Id
		End Get
		Set(ByVal value As Integer)
			Me._Id = value
		End Set
	End Property
	<DMPProperty("OWN_C_NAME", 50)> _
       Public Overridable Property Name() As String
		Get
			Return Me._Name.ReturnValue()
		End Get
		Set(ByVal Value As String)
			Me._Name = Value.ReturnValue()
		End Set
	End Property
	Public Sub New()
	End Sub
	''' <summary>
	''' Unlike Location, assigns through the Name property so the name goes through ReturnValue.
	''' </summary>
	Public Sub New(OwnerId As Integer, OwnerName As String)
		Me.Id = OwnerId
		Me.Name = OwnerName
	End Sub
	''' <summary>
	''' Equal when Ids match. The argument is cast to Owner, and records still at Id 0 compare
	''' equal.
	''' </summary>
	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		Return (Me.Id = CType(obj, DrataVia.Objects.Owner).Id)
	End Function
	Public Overrides Function GetHashCode() As Integer
		Return Me.Id
	End Function
End Class
