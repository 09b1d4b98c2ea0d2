' Maps one row of the FFCW_FORMCHILDWORKFLOW table to an object through DataMapper attributes: the
' class attribute names the "SelbeRa" target and table, and each property attribute names the
' column it fills. Id is the identity property, and equality and hashing both rest on it alone.
Option Strict On
Option Explicit On
Option Infer Off
Imports DrataVia.Objects.Interfaces
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
<DMPTableClass("SelbeRa", "FFCW_FORMCHILDWORKFLOW")> _
Public Class FORMCHILD

	Private _Id As Integer
	Private _AttachAlias As String
	Private _IsParentMultiple As Boolean
	Private _ChildFormAlias As String
	Private _ParentFormAlias As String
	Private _ParentFormActivity As Integer
	Private _ParentControlName As String
	Private _AccessList As String

	''' <summary>
	''' Marked with DMPIdProperty instead of DMPProperty, unlike every other column; Equals and
	''' GetHashCode below also use only this value.
	''' </summary>
	<DMPIdProperty("FCW_ATV_N_CODIGO", 0, True)> Public Overridable Property Id() As Integer
		Get
			Return _Id
		End Get
		Set(ByVal value As Integer)
			_Id = value
		End Set
	End Property

	<DMPProperty("FCW_C_ATTACHALIAS", 0, Nothing, False, False)> Public Overridable Property AttachAlias() As String
		Get
			Return _AttachAlias
		End Get
		Set(ByVal value As String)
			_AttachAlias = value
		End Set
	End Property

	<DMPProperty("FCW_B_ISPARENTMULTIPLE", 0, Nothing, False, False)> Public Overridable Property IsParentMultiple() As Boolean
		Get
			Return _IsParentMultiple
		End Get
		Set(ByVal value As Boolean)
			_IsParentMultiple = value
		End Set
	End Property

	<DMPProperty("FCW_C_CHILDALIAS", 0, Nothing, False, False)> Public Overridable Property ChildFormAlias() As String
		Get
			Return _ChildFormAlias
		End Get
		Set(ByVal value As String)
			_ChildFormAlias = value
		End Set
	End Property

	<DMPProperty("FCW_C_PARENTALIAS", 0, Nothing, False, False)> Public Overridable Property ParentFormAlias() As String
		Get
			Return _ParentFormAlias
		End Get
		Set(ByVal value As String)
			_ParentFormAlias = value
		End Set
	End Property

	<DMPProperty("FCW_N_PARENTACTIVITYID", 0, Nothing, False, False)> Public Overridable Property ParentFormActivity() As Integer
		Get
			Return _ParentFormActivity
		End Get
		Set(ByVal value As Integer)
			_ParentFormActivity = value
		End Set
	End Property

	<DMPProperty("FCW_C_PARENTCONTROL", 0, Nothing, False, False)> Public Overridable Property ParentControlName() As String
		Get
			Return _ParentControlName
		End Get
		Set(ByVal value As String)
			_ParentControlName = value
		End Set
	End Property

	<DMPProperty("FCW_C_ACCESSLIST", 0, Nothing, False, False)> Public Overridable Property AccessList() As String
		Get
			Return _AccessList
		End Get
		Set(ByVal value As String)
			_AccessList = value
		End Set
	End Property

	''' <summary>
	''' Two instances are equal whenever their Ids match, whatever the other fields hold, so two new
	''' objects both still at Id 0 count as equal; Nothing or another type gives False.
	''' </summary>
	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		If TypeOf obj Is FORMCHILD AndAlso Me.Id = CType(obj, FORMCHILD).Id Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Returning Id keeps hashing consistent with Equals; changing Id while the object sits in a
	''' HashSet or as a Dictionary key leaves it filed under the old hash.
	''' </summary>
	Public Overrides Function GetHashCode() As Integer
		Return Me.Id
	End Function

End Class
