''' <summary>
''' Carries plain serializable data: an Index, a field name and its value as strings, the id and
''' name of a user, and a DateModified timestamp. Each property only reads or writes its backing
''' field with no checks, so null strings and defaults such as 0 or DateTime.MinValue pass through
''' unchanged.
''' </summary>
<Serializable()> _
Public Class AlvitixHistory

	Private _Index As Integer
	Private _FieldName As String
	Private _FieldValue As String
	Private _UserId As Integer
	Private _UserName As String
	Private _DateModified As DateTime

	Public Property Index() As Integer
		Get
			Return _Index
		End Get
		Set(ByVal Value As Integer)
			_Index = Value
		End Set
	End Property

	Public Property FieldName() As String
		Get
			Return _FieldName
		End Get
		Set(ByVal Value As String)
			_FieldName = Value
		End Set
	End Property

	Public Property FieldValue() As String
		Get
			Return _FieldValue
		End Get
		Set(ByVal Value As String)
			_FieldValue = Value
		End Set
	End Property

	Public Property UserId() As Integer
		Get
			Return _UserId
		End Get
		Set(ByVal Value As Integer)
			_UserId = Value
		End Set
	End Property

	Public Property UserName() As String
		Get
			Return _UserName
		End Get
		Set(ByVal Value As String)
			_UserName = Value
		End Set
	End Property

	Public Property DateModified() As DateTime
		Get
			Return _DateModified
		End Get
		Set(ByVal Value As DateTime)
			_DateModified = Value
		End Set
	End Property

End Class
