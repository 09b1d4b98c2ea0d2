' Holds one membership record per user, keyed by UserId and mapped property by property to the
' WFMBR_MEMBERSHIP table through the DMP attributes. Most string properties pass through
' ReturnValue on both get and set, while PwdType and OldPWDs store what they are given. Seven of
' the nullable dates can be switched between Nothing and DateTime.MinValue: ReplaceNullDates fills
' the empty ones, and ReturnNullDates later clears them again. Equality and hashing use UserId
' alone.
Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' This code built from a generated POCO class. (You can regenerate the class from the database by running the DMP Tool and selecting the regeneration option.)
''' </summary>
<Serializable()> _
   <DMPTableClass("WFFramework", "WFMBR_MEMBERSHIP")> _
   Public Class Membership
	Private _Password As String
	Private _PwdQuestion As String
	Private _PwdAnswer As String
	Private _UserId As Integer
	Private _IsApproved As Boolean
	Private _IsLockedout As Boolean
	Private _CreateDate As Nullable(Of DateTime)
	Private _LastLoginDate As Nullable(Of DateTime)
	Private _LastActivityDate As Nullable(Of DateTime)
	Private _LastLockedOutDate As Nullable(Of DateTime)
	Private _LastPwdChange As Nullable(Of DateTime)
	Private _FailedPwdCount As Integer
	Private _FailedPwdDate As Nullable(Of DateTime)
	Private _FailedAnswerCount As Integer
	Private _FailedAnswerDate As Nullable(Of DateTime)
	Private _PwdType As String
	Private _PasswordExpiration As Nullable(Of DateTime)
	Private _OldPWDs As String
	Public Sub New()
	End Sub
	''' <summary>
	''' UserId is the mapped identity and the only input to Equals and GetHashCode, so it must not
	''' change while the instance sits in a hash-based collection.
	''' </summary>
	<DMPIdProperty("MBR_N_USR_N_ID", 0, True)> _
       Public Overridable Property UserId() As Integer
		Get
			Return Me._UserId
		End Get
		Set(ByVal value As Integer)
			Me._UserId = value
		End Set
	End Property
	<DMPProperty("MBR_C_PASSWORD", 100)> _
       Public Overridable Property Password() As String
		Get
			Return Me._Password.ReturnValue()
		End Get
		Set(ByVal value As String)
			Me._Password = value.ReturnValue()
		End Set
	End Property
	<DMPProperty("MBR_C_PWDQUESTION", 256)> _
       Public Overridable Property PwdQuestion() As String
		Get
			Return Me._PwdQuestion.ReturnValue()
		End Get
		Set(ByVal Value As String)
			Me._PwdQuestion = Value.ReturnValue()
		End Set
	End Property
	<DMPProperty("MBR_C_PWDANSWER", 128)> _
       Public Overridable Property PwdAnswer() As String
		Get
			Return Me._PwdAnswer.ReturnValue()
		End Get
		Set(ByVal Value As String)
			Me._PwdAnswer = Value.ReturnValue()
		End Set
	End Property
	<DMPProperty("MBR_B_ISAPPROVED")> _
       Public Overridable Property IsApproved() As Boolean
		Get
			Return Me._IsApproved
		End Get
		Set(ByVal Value As Boolean)
			Me._IsApproved = Value
		End Set
	End Property
	<DMPProperty("MBR_B_ISLOCKEDOUT")> _
       Public Overridable Property IsLockedout() As Boolean
		Get
			Return Me._IsLockedout
		End Get
		Set(ByVal Value As Boolean)
			Me._IsLockedout = Value
		End Set
	End Property
	<DMPProperty("MBR_D_CREATEDATE")> _
       Public Overridable Property CreateDate() As Nullable(Of DateTime)
		Get
			Return Me._CreateDate
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			Me._CreateDate = Value
		End Set
	End Property
	<DMPProperty("MBR_D_LASTLOGINDATE")> _
       Public Overridable Property LastLoginDate() As Nullable(Of DateTime)
		Get
			Return Me._LastLoginDate
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			Me._LastLoginDate = Value
		End Set
	End Property
	<DMPProperty("MBR_D_LASTACTIVITYDATE")> _
       Public Overridable Property LastActivityDate() As Nullable(Of DateTime)
		Get
			Return Me._LastActivityDate
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			Me._LastActivityDate = Value
		End Set
	End Property
	<DMPProperty("MBR_D_LASTLOCKEDOUTDATE")> _
       Public Overridable Property LastLockedOutDate() As Nullable(Of DateTime)
		Get
			Return Me._LastLockedOutDate
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			Me._LastLockedOutDate = Value
		End Set
	End Property
	<DMPProperty("MBR_D_LASTPWDCHANGE")> _
       Public Overridable Property LastPwdChange() As Nullable(Of DateTime)
		Get
			Return Me._LastPwdChange
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			Me._LastPwdChange = Value
		End Set
	End Property
	<DMPProperty("MBR_N_FAILEDPWDCOUNT")> _
       Public Overridable Property FailedPwdCount() As Integer
		Get
			Return Me._FailedPwdCount
		End Get
		Set(ByVal Value As Integer)
			Me._FailedPwdCount = Value
		End Set
	End Property
	<DMPProperty("MBR_D_FAILEDPWD")> _
       Public Overridable Property FailedPwdDate() As Nullable(Of DateTime)
		Get
			Return Me._FailedPwdDate
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			Me._FailedPwdDate = Value
		End Set
	End Property
	<DMPProperty("MBR_N_FAILEDANSWERCOUNT")> _
       Public Overridable Property FailedAnswerCount() As Integer
		Get
			Return Me._FailedAnswerCount
		End Get
		Set(ByVal Value As Integer)
			Me._FailedAnswerCount = Value
		End Set
	End Property
	<DMPProperty("MBR_D_FAILEDANSWER")> _
       Public Overridable Property FailedAnswerDate() As Nullable(Of DateTime)
		Get
			Return Me._FailedAnswerDate
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			Me._FailedAnswerDate = Value
		End Set
	End Property
	''' <summary>
	''' Unlike the other string properties, PwdType and OldPWDs skip ReturnValue and keep the
	''' assigned string unchanged, Nothing included.
	''' </summary>
	<DMPProperty("MBR_C_PWDTYPE", 3)> _
       Public Overridable Property PwdType() As String
		Get
			Return Me._PwdType
		End Get
		Set(ByVal Value As String)
			Me._PwdType = Value
		End Set
	End Property
	''' <summary>
	''' PasswordExpiration is nullable like the other dates but is left out of both ReplaceNullDates
	''' and ReturnNullDates, so a missing value stays Nothing through both calls.
	''' </summary>
	<DMPProperty("MBR_D_PWDEXPIRATION")> _
       Public Overridable Property PasswordExpiration() As Nullable(Of DateTime)
		Get
			Return Me._PasswordExpiration
		End Get
		Set(ByVal Value As Nullable(Of DateTime))
			Me._PasswordExpiration = Value
		End Set
	End Property
	<DMPProperty("MBR_C_OLDPWDS")> _
       Public Overridable Property OldPWDs() As String
		Get
			Return Me._OldPWDs
		End Get
		Set(ByVal Value As String)
			Me._OldPWDs = Value
		End Set
	End Property

       ''' <summary>
       ''' Fills each of the seven tracked dates that has no value with DateTime.MinValue and leaves
       ''' dates that already hold a value as they are. After this call HasValue is True for all
       ''' seven, but PasswordExpiration is not touched.
       ''' </summary>
       Public Overridable Sub ReplaceNullDates()
           If Not Me.CreateDate.HasValue Then Me.CreateDate = New Nullable(Of DateTime)(DateTime.MinValue)
           If Not Me.LastLoginDate.HasValue Then Me.LastLoginDate = New Nullable(Of DateTime)(DateTime.MinValue)
           If Not Me.LastActivityDate.HasValue Then Me.LastActivityDate = New Nullable(Of DateTime)(DateTime.MinValue)
           If Not Me.LastLockedOutDate.HasValue Then Me.LastLockedOutDate = New Nullable(Of DateTime)(DateTime.MinValue)
           If Not Me.LastPwdChange.HasValue Then Me.LastPwdChange = New Nullable(Of DateTime)(DateTime.MinValue)
           If Not Me.FailedPwdDate.HasValue Then Me.FailedPwdDate = New Nullable(Of DateTime)(DateTime.MinValue)
           If Not Me.FailedAnswerDate.HasValue Then Me.FailedAnswerDate = New Nullable(Of DateTime)(DateTime.MinValue)
       End Sub

       ''' <summary>
       ''' Reverses ReplaceNullDates by turning each of the seven tracked dates that equals
       ''' DateTime.MinValue back into Nothing. A date that really was MinValue before
       ''' ReplaceNullDates cannot be told apart, so it is cleared as well. Example: a LastLoginDate
       ''' of Nothing becomes MinValue after ReplaceNullDates and Nothing again here, while a real
       ''' login time passes through both calls unchanged.
       ''' </summary>
       Public Overridable Sub ReturnNullDates()
           ' HasValue is tested first, so the MinValue comparison runs only on a date that is
           ' present. An empty date is skipped because it is already Nothing.
           If Me.CreateDate.HasValue Then If Me.CreateDate = DateTime.MinValue Then Me.CreateDate = Nothing
           If Me.LastLoginDate.HasValue Then If Me.LastLoginDate = DateTime.MinValue Then Me.LastLoginDate = Nothing
           If Me.LastActivityDate.HasValue Then If Me.LastActivityDate = DateTime.MinValue Then Me.LastActivityDate = Nothing
           If Me.LastLockedOutDate.HasValue Then If Me.LastLockedOutDate = DateTime.MinValue Then Me.LastLockedOutDate = Nothing
           If Me.LastPwdChange.HasValue Then If Me.LastPwdChange = DateTime.MinValue Then Me.LastPwdChange = Nothing
           If Me.FailedPwdDate.HasValue Then If Me.FailedPwdDate = DateTime.MinValue Then Me.FailedPwdDate = Nothing
           If Me.FailedAnswerDate.HasValue Then If Me.FailedAnswerDate = DateTime.MinValue Then Me.FailedAnswerDate = Nothing
       End Sub

       ''' <summary>
       ''' Two memberships are equal when their UserId values match, whatever their other fields
       ''' hold. The argument is cast to Membership before the comparison.
       ''' </summary>
       Public Overrides Function Equals(ByVal obj As Object) As Boolean
           Return (Me.UserId = CType(obj, DrataVia.Objects.Membership).UserId)
       End Function
       ''' <summary>
       ''' Returns UserId itself, so instances that Equals treats as equal also get the same hash.
       ''' </summary>
       Public Overrides Function GetHashCode() As Integer
           Return Me.UserId
       End Function
End Class
