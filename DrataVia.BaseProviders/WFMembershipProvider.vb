' Implements an ASP.NET membership provider over two stores: the framework's user base records and
' a separate per-user membership row holding the password, lockout counters, security question and
' answer, and activity dates. Public overrides parse the login with ParseNumericLogin and load the
' membership row through LoadMembership. They act on that row and persist it through
' UpdateMembership, which raises audit events for password, approval and lock changes before
' saving. Passwords are stored hashed, encrypted or in clear text according to the configured
' format, and each row carries a type code so CheckPassword and RetrievePassword can read rows
' written under any format. Initialize must run first: it fills the policy fields and creates
' ProviderMessages, which the error paths use. Under Windows authentication many operations return
' early, and logins can be checked against directory servers listed in settings.
Imports System.Configuration.Provider
Imports System.Collections.Specialized
Imports System.DirectoryServices
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Security
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.DataMapper
Imports DrataVia.Library
Imports DrataVia.Library.DataHelper
Imports DrataVia.Library.Encryption
Imports DrataVia.Library.Utility
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.AccessManagement
Imports Membership = DrataVia.Objects.Membership
Imports User = DrataVia.Library.User

Partial Public Class WFMembershipProvider
	Inherits MembershipProvider

#Region "Standard Properties"
	''' <summary>
	''' The name is fixed, and the setter discards any value, so configuration cannot change it.
	''' </summary>
	Public Overrides Property ApplicationName() As String
		Get
			Return "WFFramework"
		End Get
		Set(ByVal Value As String)
		End Set
	End Property
	Public Overrides ReadOnly Property EnablePasswordReset() As Boolean
		Get
			Return _EnablePasswordReset
		End Get
	End Property
	''' <summary>
	''' Gates GetPassword, and Initialize enables it unless configured otherwise.
	''' </summary>
	Public Overrides ReadOnly Property EnablePasswordRetrieval() As Boolean
		Get
			Return _EnablePasswordRetrieval
		End Get
	End Property
	''' <summary>
	''' When True, GetPassword and ResetPassword compare the supplied answer with the decrypted
	''' stored answer before doing anything.
	''' </summary>
	Public Overrides ReadOnly Property RequiresQuestionAndAnswer() As Boolean
		Get
			Return _RequiresQuestionAndAnswer
		End Get
	End Property
	''' <summary>
	''' Enforced only in CreateUser, and only against other users that already have a membership
	''' row.
	''' </summary>
	Public Overrides ReadOnly Property RequiresUniqueEmail() As Boolean
		Get
			Return _RequiresUniqueEmail
		End Get
	End Property
	''' <summary>
	''' Read by UpdateFailureCount, where a failure that brings the count within the window up to
	''' this value locks the account.
	''' </summary>
	Public Overrides ReadOnly Property MaxInvalidPasswordAttempts() As Integer
		Get
			Return _MaxInvalidPasswordAttempts
		End Get
	End Property
	''' <summary>
	''' In minutes: UpdateFailureCount restarts the count when the last recorded failure is older
	''' than this.
	''' </summary>
	Public Overrides ReadOnly Property PasswordAttemptWindow() As Integer
		Get
			Return _PasswordAttemptWindow
		End Get
	End Property
	''' <summary>
	''' Decides how new passwords are stored. Existing rows keep their own type code, so changing
	''' the format does not stop older passwords from validating.
	''' </summary>
	Public Overrides ReadOnly Property PasswordFormat() As MembershipPasswordFormat
		Get
			Return _PasswordFormat
		End Get
	End Property
	''' <summary>
	''' Counted as non-word characters by OnValidatingPassword, and also passed to GeneratePassword
	''' in ResetPassword.
	''' </summary>
	Public Overrides ReadOnly Property MinRequiredNonAlphanumericCharacters() As Integer
		Get
			Return _MinRequiredNonAlphanumericCharacters
		End Get
	End Property
	''' <summary>
	''' Zero disables the length check, and ResetPassword then generates passwords of the field
	''' default length instead.
	''' </summary>
	Public Overrides ReadOnly Property MinRequiredPasswordLength() As Integer
		Get
			Return _MinRequiredPasswordLength
		End Get
	End Property
	''' <summary>
	''' Applied only when non-blank, in addition to the length and non-alphanumeric checks.
	''' </summary>
	Public Overrides ReadOnly Property PasswordStrengthRegularExpression() As String
		Get
			Return _PasswordStrengthRegularExpression
		End Get
	End Property
#End Region

#Region "Helper Functions"
	''' <summary>
	''' Length of passwords generated by ResetPassword when MinRequiredPasswordLength is zero. When
	''' the minimum is non-zero, ResetPassword overwrites this field with it, and the new value
	''' remains for later calls.
	''' </summary>
	Private _newPasswordLength As Integer = 8
	''' <summary>
	''' The False here applies only before Initialize, which sets it to True unless configuration
	''' says otherwise.
	''' </summary>
	Private _EnablePasswordReset As Boolean = False
	''' <summary>
	''' Replaced in Initialize by the configured provider name when one is given, and stamped on
	''' every MembershipUser this class builds.
	''' </summary>
	Private _ProviderName As String = "WFMembershipProvider"
	''' <summary>
	''' Cache for LDAPPaths, which stays Nothing until a non-blank setting has been parsed once.
	''' </summary>
	Private _ldapPaths As Dictionary(Of String, String) = Nothing

	''' <summary>
	''' Returns the stored form of a password and reports the row's type code through EncType. The
	''' codes HSH, ENC and CLR are what CheckPassword and RetrievePassword switch on, compared
	''' without regard to case.
	''' </summary>
	Private Function EncodePassword(ByVal password As String, ByRef EncType As String) As String
		Dim encodedPassword As String = password

		Select Case PasswordFormat
			Case MembershipPasswordFormat.Hashed
				Dim myHash As New Hash()
				encodedPassword = myHash.GetHash(password)
				EncType = "HSH"
			Case MembershipPasswordFormat.Encrypted
				encodedPassword = DrataVia.Library.Encryption.Encrypt(password, True)
				EncType = "ENC"
			' Clear format returns the password unchanged.
			Case Else 'default not specified
				EncType = "CLR"
		End Select

		Return encodedPassword
	End Function

	''' <summary>
	''' Parses the LDAP paths setting, a semicolon-separated list of domain|path pairs, into a map
	''' from domain to path. For "A|pathA;;B|pathB" the blank entry is skipped, leaving domains A
	''' and B. The map is cached after the first parse, but a blank setting returns Nothing without
	''' caching, so it is re-read on every access.
	''' </summary>
	Private ReadOnly Property LDAPPaths As Dictionary(Of String, String)
		Get
			If _ldapPaths IsNot Nothing Then Return _ldapPaths
			If String.IsNullOrWhiteSpace(Settings.GetSetting(Of String)("WFFramework.LDAPPaths", String.Empty)) Then Return Nothing
			Dim spaths() As String = Settings.GetSetting(Of String)("WFFramework.LDAPPaths", String.Empty).Split(";"c)
			If spaths Is Nothing Then Return Nothing
			Dim paths As New Dictionary(Of String, String)
			For i As Integer = 0 To UBound(spaths)
				' Each non-blank entry must contain a pipe, because element 1 of the split is
				' read. A repeated domain makes Dictionary.Add throw.
				If Not String.IsNullOrWhiteSpace(spaths(i)) Then paths.Add(spaths(i).Split("|"c)(0), spaths(i).Split("|"c)(1))
			Next
			_ldapPaths = paths
			Return paths
		End Get
	End Property

	''' <summary>
	''' Checks for valid password
	''' </summary>
	''' <param name="username"></param>
	''' <param name="password"></param>
	''' <param name="dbpassword"></param>
	''' <param name="encType"></param>
	''' <returns></returns>
	Private Function CheckPassword(ByVal username As String, ByVal password As String, ByVal dbpassword As String, ByVal encType As String) As Boolean
		' Directory login takes precedence. When Windows logon is enabled and at least one LDAP
		' path is configured, the stored password is never consulted.
		If Settings.GetSetting(Of Boolean)("WFFramework.UseWindowsLogon", False) AndAlso LDAPPaths IsNot Nothing AndAlso LDAPPaths.Any Then Return ADAuthentication(username, password)
		' Under Windows authentication the platform has already identified the user, so any
		' password is accepted here.
		If Settings.IsWindowsAuthentication Then Return True

		Dim toReturn As Boolean = False
		username = User.ParseNumericLogin(username)
		' The row's type code picks the comparison. An unknown code, like CLR, falls through to
		' plain string equality, which is case-sensitive.
		Select Case encType.ToLower
			Case "enc"
				'for Encryption passwords
				Dim tmp As String = Decrypt(dbpassword)
				If tmp = password Then toReturn = True
			Case "hsh"
				'for hash passwords
				Dim myHash As New Hash()
				Dim tmp As String = myHash.GetHash(password)
				If tmp = dbpassword Then toReturn = True
			Case Else
				If password = dbpassword Then toReturn = True
		End Select
		Return toReturn
	End Function

	''' <summary>
	''' Check user against LDAPPaths
	''' </summary>
	''' <param name="username"></param>
	''' <param name="password"></param>
	''' <returns></returns>
	Private Function ADAuthentication(ByVal username As String, ByVal password As String) As Boolean
		Dim toReturn As Boolean = False


		Try
			' A name without a domain gets the first domain key the map yields, so "jdoe" with
			' first key "CORP" becomes "CORP\jdoe". A doubled backslash is collapsed to one.
			If Not username.Contains("\") Then
				username = $"{LDAPPaths.Keys.FirstOrDefault()}\{username}".Replace("\\", "\")
			End If
			' The domain is the text before the first backslash. Removing that text and every
			' backslash leaves the account name, which is used both to bind and to search.
			Dim domain As String = username.Substring(0, username.IndexOf("\"))
			username = username.Replace(domain, String.Empty).Replace("\", String.Empty)

			' An unknown domain, or a null or empty password, returns False without contacting the
			' directory.
			If LDAPPaths.Keys.Contains(domain) AndAlso Not String.IsNullOrEmpty(password) Then
				Using Entry As New DirectoryEntry(LDAPPaths(domain), username, password)
				' Reading NativeObject forces the bind with the supplied credentials. Wrong
				' credentials throw here and end in the Catch below with False.
				Dim nativeObject As [Object] = Entry.NativeObject
				Using Searcher As New DirectorySearcher(Entry)
				'https://support.microsoft.com/en-us/help/315072/how-to-use-directorysearcher-filters-in-visual-c
				Dim safeName As String = username.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
				' The escaping keeps backslash, star, parentheses and NUL in the name from
				' changing the filter's meaning. The login succeeds only when the bound search
				' finds the account.
				Searcher.Filter = $"(SAMAccountName={safeName})"
				Searcher.PropertiesToLoad.Add("cn")
				Dim result As SearchResult = Searcher.FindOne()
				If result IsNot Nothing Then toReturn = True 'you can refine auth here as well instead of the search filter
				End Using
				End Using
			End If
		Catch ex As Exception
			' Bind and search failures are logged as warnings and reported as a refused login
			' rather than an error.
			Events.Raise(EventTypes.Warning, "Authentication", ex.ToString, EventCodes.General, Nothing)
		End Try

		Return toReturn
	End Function

	''' <summary>
	''' Writes a SUCCESS or DENIED security event. Callers decide when an attempt is final; for
	''' example, ValidateUser logs success only after its extra checks.
	''' </summary>
	Private Sub LogAuthenticationAttempt(ByVal authValue As Boolean, ByVal userName As String)
		If authValue Then
			Events.RaiseSecurity("Authentication", userName, "SUCCESS")
		Else
			Events.RaiseSecurity("Authentication", userName, "DENIED")
		End If
	End Sub

	Private Sub LogResetPassword(ByVal userName As String)
		Events.RaiseSecurity("Authentication.PWD", userName, "Password reset")
	End Sub

	''' <summary>
	''' Turns a stored password back into plain text for GetPassword. Hashed rows yield an empty
	''' string because a hash cannot be reversed, and Windows authentication also yields an empty
	''' string.
	''' </summary>
	Private Function RetrievePassword(ByVal password As String, ByVal encType As String) As String
		Dim toReturn As String
		If Settings.IsWindowsAuthentication Then Return String.Empty
		Select Case encType.ToLower
			Case "enc"
				'for Encryption passwords
				toReturn = Decrypt(password)
			Case "hsh"
				'for hash passwords
				toReturn = String.Empty
			Case Else
				toReturn = password
		End Select
		Return toReturn
	End Function

	''' <summary>
	''' Null or empty values fall back to the default, and anything else is returned as is.
	''' Initialize's conversions therefore throw on text that is not a number or a Boolean.
	''' </summary>
	Private Function GetConfigValue(ByVal configValue As String, ByVal defaultValue As String) As String
		If String.IsNullOrEmpty(configValue) Then
			Return defaultValue
		Else
			Return configValue
		End If
	End Function

	''' <summary>
	''' Converts membership rows into MembershipUser objects, taking the login name and e-mail from
	''' the matching user base record. A CustomException becomes the not-found ProviderException,
	''' and any other error is logged and becomes the generic one.
	''' </summary>
	Private Function GetMembersFromVO(ByVal ValueObjectCollection As IEnumerable(Of Membership)) As MembershipUserCollection
		Dim toReturn As New MembershipUserCollection
		Try
			For i As Integer = 0 To ValueObjectCollection.Count - 1
				' Null dates must be replaced before the .Value reads below, which would throw on
				' a Nothing date.
				ValueObjectCollection(i).ReplaceNullDates()
				Dim SiteMember = ValueObjectCollection(i)
				Dim UserName As String = GetUserName(SiteMember.UserId, True)
				Dim cSite As Interfaces.IUserBase = UserBaseManager.GetUser(UserName, Nothing, True)
				' The user id is the provider key, which lets GetUser(Object) resolve the user
				' again. The comment argument is always empty.
				toReturn.Add(New System.Web.Security.MembershipUser(_ProviderName, UserName, CType(SiteMember.UserId, Object), cSite.Email, SiteMember.PwdQuestion, String.Empty, SiteMember.IsApproved, SiteMember.IsLockedout, SiteMember.CreateDate.Value, SiteMember.LastLoginDate.Value, SiteMember.LastActivityDate.Value, SiteMember.LastPwdChange.Value, SiteMember.LastLockedOutDate.Value))
			Next
		Catch nex As CustomException
			Throw New ProviderException(ProviderMessages.GetText("notfound", Nothing))
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try

		Return toReturn
	End Function

	''' <summary>
	''' Single-row counterpart of GetMembersFromVO, with the same date replacement and error
	''' mapping.
	''' </summary>
	Private Function GetUserFromVO(ByVal MembershipVO As Membership) As MembershipUser
		Dim toReturn As System.Web.Security.MembershipUser
		Try
			Dim UserName As String = GetUserName(MembershipVO.UserId, True)
			Dim cSite As Interfaces.IUserBase = UserBaseManager.GetUser(UserName, Nothing, True)
			MembershipVO.ReplaceNullDates()
			With MembershipVO
				toReturn = New System.Web.Security.MembershipUser(_ProviderName, UserName, CType(.UserId, Object), cSite.Email, .PwdQuestion, String.Empty, .IsApproved, .IsLockedout, .CreateDate.Value, .LastLoginDate.Value, .LastActivityDate.Value, .LastPwdChange.Value, .LastLockedOutDate.Value)
			End With

		Catch nex As CustomException
			Throw New ProviderException(ProviderMessages.GetText("notfound", Nothing))
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try

		Return toReturn
	End Function

	''' <summary>
	''' Records one failed password attempt (Answer False) or security-answer attempt (Answer True)
	''' and may lock the account. The count restarts at 1 when it was zero or the last failure is
	''' older than PasswordAttemptWindow minutes; otherwise it grows by one. Example with 5 attempts
	''' and a 10-minute window: a stored count of 4 from 3 minutes ago becomes 5 and locks, while
	''' the same count from 12 minutes ago restarts at 1.
	''' </summary>
	Private Sub UpdateFailureCount(ByVal username As String, Optional ByVal Answer As Boolean = False)
		Try
			username = User.ParseNumericLogin(username)
			' A denied attempt is logged on every call, even for unknown users, who return just
			' below.
			LogAuthenticationAttempt(False, username)
			'load the user related membership values
			Dim Info As Membership = LoadMembership(username, False)
			If Info Is Nothing OrElse Info.UserId = 0 Then Return
			With Info
				Dim curCount As Integer
				' With no recorded failure date the window ends at Date.MinValue plus a few
				' minutes, which is always past, so the count restarts.
				Dim curDate As Date = Date.MinValue
				If Info Is Nothing Then Return
				If Answer = False Then
					curCount = Info.FailedPwdCount
					If Info.FailedPwdDate.HasValue Then curDate = Info.FailedPwdDate
				Else
					curCount = Info.FailedAnswerCount
					If Info.FailedAnswerDate.HasValue Then curDate = Info.FailedAnswerDate
				End If

				Dim passFail As Date = curDate.AddMinutes(PasswordAttemptWindow)
				If curCount = 0 OrElse Date.Now > passFail Then
					If Answer = False Then
						.FailedPwdCount = 1
						.FailedPwdDate = Now()
					Else
						.FailedAnswerCount = 1
						.FailedAnswerDate = Now()
					End If
				Else
					curCount += 1
					' On lockout the counter itself is not written, and UnlockUser later resets
					' both counters. Answer failures are measured against the same limit as
					' password failures.
					If curCount >= MaxInvalidPasswordAttempts Then
						.IsLockedout = True
						.LastLockedOutDate = Now()
					Else
						If Answer = False Then
							.FailedPwdCount = curCount
						Else
							.FailedAnswerCount = curCount
						End If
					End If
				End If
			End With

			' Saved through UpdateMembership, so a new lock also raises the Locked security event.
			UpdateMembership(Info)
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try
	End Sub

	''' <summary>
	''' Load site member info
	''' </summary>
	''' <param name="UserName"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function LoadMembership(ByVal UserName As String, ByVal FailNotFound As Boolean) As Membership
		' Resolves the login to a user base record, then loads the membership row keyed by that
		' user's id from the default cache. An unknown user, or one with id 0, gives Nothing.
		' Callers that pass False for FailNotFound test for both Nothing and a zero UserId.
		Dim toReturn As Membership
		Try
			UserName = User.ParseNumericLogin(UserName)
			Dim objUser As Interfaces.IUserBase = UserBaseManager.GetUser(UserName, Nothing, FailNotFound)
			If objUser Is Nothing OrElse objUser.Id = 0 Then Return Nothing
			Dim tmpInst As Membership = DBContext.GetItem(Of Membership)(objUser.Id, Nothing, Nothing, CacheManagement.CacheType.Default)
			If FailNotFound Then
				If tmpInst Is Nothing OrElse tmpInst.UserId = 0 Then Throw New ProviderException(ProviderMessages.GetText("notfound", Nothing))
			End If
			toReturn = tmpInst
		Catch nex As CustomException
			Throw New ProviderException(ProviderMessages.GetText("notfound", Nothing))
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try
		Return toReturn
	End Function

	''' <summary>
	''' Persists a membership row after a licensing check and audit events. If CheckActivateUser
	''' throws MaxUsersReached, the row is marked unapproved in memory only, and the exception
	''' propagates before anything is saved.
	''' </summary>
	Private Sub UpdateMembership(ByVal MembershipInfo As Membership)
		MembershipInfo.ReturnNullDates()
		Try
			UserLicense.CheckActivateUser(MembershipInfo.UserId)
		Catch ex As MaxUsersReached
			MembershipInfo.IsApproved = False
			Throw
		End Try

		Try
			' The uncached copy is the last saved state. Comparing against it means a new
			' password, an approval change or a lock change each raises exactly one security
			' event.
			Dim origUserMembership As Membership = DBContext.GetItem(Of Membership)(MembershipInfo.UserId, Nothing, Nothing, CacheManagement.CacheType.NoCache)
			If origUserMembership.Password <> MembershipInfo.Password Then
				Events.RaiseSecurity("Authentication", $"USERID:{MembershipInfo.UserId}", "Password Changed")
			End If
			If origUserMembership.IsApproved <> MembershipInfo.IsApproved Then
				If MembershipInfo.IsApproved Then
					Events.RaiseSecurity("Authentication", $"USERID:{MembershipInfo.UserId}", "Activated")
				Else
					Events.RaiseSecurity("Authentication", $"USERID:{MembershipInfo.UserId}", "Deactivated")
				End If
			End If
			If origUserMembership.IsLockedout <> MembershipInfo.IsLockedout Then
				If MembershipInfo.IsLockedout Then
					Events.RaiseSecurity("Authentication", $"USERID:{MembershipInfo.UserId}", "Locked")
				Else
					Events.RaiseSecurity("Authentication", $"USERID:{MembershipInfo.UserId}", "Unlocked")
				End If
			End If
		Finally
			' The save sits in Finally, so it runs even if the audit comparison above throws; that
			' exception still propagates afterwards.
			DBContext.UpdateItem(MembershipInfo, Nothing)
		End Try

	End Sub

	''' <summary>
	''' Removes only the membership row. DeleteUser removes the user base record separately.
	''' </summary>
	Private Sub DeleteMembership(UserId As Integer)
		DBContext.DeleteItem(Of Membership)(UserId.ToString(), String.Empty, False)
	End Sub

	''' <summary>
	''' FindUsersBySomething
	''' </summary>
	''' <param name="fieldToMatch">The property or Field to match</param>
	''' <param name="fieldValueToMatch">Value to match against</param>
	''' <param name="pageIndex">page to retrieve</param>
	''' <param name="pageSize">number of records/page</param>
	''' <param name="totalRecords">total number of records that matched</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function FindUsersBySomething(ByVal fieldToMatch As String, ByVal fieldValueToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
		' Pages through user base records whose field is like the value, sorted by that field and
		' skipping pageSize*pageIndex rows, so page 2 with size 25 starts at row 50. Users without
		' a membership row are dropped, so a page can hold fewer than pageSize users.
		' totalRecords, however, counts every matching user base record.
		Dim toReturn As New MembershipUserCollection
		Try
			Dim matching = Filter.CreateFilter(Expressions.CreateFilter(fieldToMatch, DMPAttributes.Interfaces.IListFilter.CompareType.IsLike, fieldValueToMatch, True))
			'This gets all of the matching UserBase records
			Dim iusers As IEnumerable(Of Interfaces.IUserBase) = UserBaseManager.ListUsers(Sort.CreateSortList(fieldToMatch, True), matching, pageSize, pageSize * pageIndex, Nothing)
			'The membership records of this page's users
			Dim allMembership As New List(Of Membership)
			'now, iterate through the users list and get their membership records

			For Each usr As Interfaces.IUserBase In iusers
				Dim tmpMembership As Membership = DBContext.GetItem(Of Membership)(usr.Id, Nothing, Nothing, CacheManagement.CacheType.Default)
				If tmpMembership IsNot Nothing AndAlso tmpMembership.UserId > 0 Then
					allMembership.Add(tmpMembership)
				End If
			Next
			totalRecords = DBContext.CountItems(Of DrataVia.Objects.UserBase)(matching, True, CacheManagement.CacheType.Both)
			toReturn = GetMembersFromVO(allMembership)
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try

		Return toReturn
	End Function

#End Region


#Region " Init Provider "
	''' <summary>
	''' Must run before any other member. It reads the policy fields from configuration, with
	''' defaults of 5 attempts, a 10-minute window, 0 non-alphanumeric characters and a length of 7.
	''' Reset and retrieval are enabled by default, question and answer are not required, and e-mail
	''' must be unique. It also creates ProviderMessages.
	''' </summary>
	Public Overrides Sub Initialize(ByVal name As String, ByVal config As NameValueCollection)
		Events.Raise(EventTypes.Debug, "Membership Provider", "Init Load", EventCodes.General, Nothing)

		' Verify that config isn't null
		If config Is Nothing Then
			Throw New ArgumentNullException("config")
		End If

		' Assign the provider a default name if it doesn't have one
		If Not (name Is Nothing) AndAlso name.Length > 0 Then
			_ProviderName = name
		End If

		' Add a default "description" attribute to config if the
		' attribute doesn’t exist or is empty
		If String.IsNullOrEmpty(config("description")) Then
			config.Remove("description")
			config.Add("description", "DrataVia Framework Membership Provider")
		End If

		' Call the base class’s Initialize method
		MyBase.Initialize(_ProviderName, config)
		_MaxInvalidPasswordAttempts = Convert.ToInt32(GetConfigValue(config("maxInvalidPasswordAttempts"), "5"))
		_PasswordAttemptWindow = Convert.ToInt32(GetConfigValue(config("passwordAttemptWindow"), "10"))
		_MinRequiredNonAlphanumericCharacters = Convert.ToInt32(GetConfigValue(config("minRequiredNonAlphanumericCharacters"), "0"))
		_MinRequiredPasswordLength = Convert.ToInt32(GetConfigValue(config("minRequiredPasswordLength"), "7"))
		_PasswordStrengthRegularExpression = Convert.ToString(GetConfigValue(config("passwordStrengthRegularExpression"), String.Empty))
		_EnablePasswordReset = Convert.ToBoolean(GetConfigValue(config("enablePasswordReset"), "True"))
		_EnablePasswordRetrieval = Convert.ToBoolean(GetConfigValue(config("enablePasswordRetrieval"), "True"))
		_RequiresQuestionAndAnswer = Convert.ToBoolean(GetConfigValue(config("requiresQuestionAndAnswer"), "False"))
		_RequiresUniqueEmail = Convert.ToBoolean(GetConfigValue(config("requiresUniqueEmail"), "True"))

		' Only "hashed" and "clear", in any case, are recognized. Any other value, including a
		' missing one, selects Encrypted.
		Dim temppwd As String = GetConfigValue(config("passwordFormat"), String.Empty).ToLower
		Select Case temppwd
			Case "hashed"
				_PasswordFormat = MembershipPasswordFormat.Hashed
			Case "clear"
				_PasswordFormat = MembershipPasswordFormat.Clear
			Case Else
				_PasswordFormat = MembershipPasswordFormat.Encrypted
		End Select

		ProviderMessages = New LocalGlossary
		Events.Raise(EventTypes.Debug, "Membership Provider", "End Load", EventCodes.General, Nothing)
	End Sub

#End Region

#Region "The DO Stuff"

	''' <summary>
	''' Raises the base event first so subscribers can cancel or attach a failure, and runs the
	''' local policy only when neither happened. A too-short password cancels at once. Otherwise the
	''' password is cancelled when it has fewer non-word characters than required or fails the
	''' strength expression.
	''' </summary>
	Protected Overrides Sub OnValidatingPassword(ByVal e As ValidatePasswordEventArgs)
		MyBase.OnValidatingPassword(e)
		If Not e.Cancel Then
			If e.FailureInformation Is Nothing Then 'Only matters if coming from password reset/change
				'i'm doing this verification, because .NET documentation says regular expression check is orthogonal to reqNonAlphaNumeric check
				If MinRequiredPasswordLength > 0 Then
					If e.Password.Length < MinRequiredPasswordLength Then
						e.Cancel = True 'set cancel so .NET doesn't throw exception for Min_Password_Length
						Return
					End If
				End If
				If MinRequiredNonAlphanumericCharacters > 0 Then
					' Removing word characters leaves the rest to count: "ab1!?" leaves "!?",
					' giving 2. Underscore is a word character and does not count.
					Dim ncnt As Integer = Regex.Replace(e.Password, "\w", String.Empty).Count()
					e.Cancel = (ncnt < MinRequiredNonAlphanumericCharacters)
				End If
				If Not String.IsNullOrWhiteSpace(PasswordStrengthRegularExpression) Then
					' OrElse keeps a failure from the non-alphanumeric check from being cleared.
					e.Cancel = e.Cancel OrElse Not Regex.IsMatch(e.Password, PasswordStrengthRegularExpression)
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Changes the password
	''' </summary>
	''' <param name="username"></param>
	''' <param name="oldPwd"></param>
	''' <param name="newPwd"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function ChangePassword(ByVal username As String, ByVal oldPwd As String, ByVal newPwd As String) As Boolean
		' Under Windows authentication no passwords are kept here, so the change reports success
		' without doing anything.
		If Settings.IsWindowsAuthentication Then Return True
		Try
			username = User.ParseNumericLogin(username)
			'First, validate user name and password
			'If refusing to validate because of expired password, allow password change (continue)
			Try
				' ValidateUser throws PasswordExpiredException only after the old password has
				' matched. Ignoring it lets users with expired passwords set a new one, while a
				' wrong old password still returns False.
				If Not ValidateUser(username, oldPwd) Then Return False
			Catch pwdEx As PasswordExpiredException
				' continue
			End Try
			Dim pwdValidation As New ValidatePasswordEventArgs(username, newPwd, True)
			' Make sure new password is different from old password
			If oldPwd = newPwd Then Throw New ProviderException(ProviderMessages.GetText("errdif", Nothing))

			' If validation attached FailureInformation that is not a ProviderException, the
			' general handler below logs it and returns False rather than rethrowing it.
			OnValidatingPassword(pwdValidation)
			If pwdValidation.Cancel Then
				If pwdValidation.FailureInformation IsNot Nothing Then
					Throw pwdValidation.FailureInformation
				Else
					Throw New ProviderException(ProviderMessages.GetText("errchange", Nothing))
				End If
			End If

			' Loaded only after validation. CheckOldPWDs throws a ProviderException when the new
			' password matches an entry in the stored history.
			Dim Info As Membership = LoadMembership(username, True)
			CheckOldPWDs(Info, newPwd)

			'password validated - now change the password and log the change
			Select Case PasswordFormat
				' Same format switch as EncodePassword, writing the type code to the row so later
				' checks read the password correctly.
				Case MembershipPasswordFormat.Hashed
					Dim myHash As New Hash()
					Info.Password = myHash.GetHash(newPwd)
					Info.PwdType = "HSH"
				Case MembershipPasswordFormat.Encrypted
					Info.Password = DrataVia.Library.Encryption.Encrypt(newPwd, True)
					Info.PwdType = "ENC"
				Case MembershipPasswordFormat.Clear
					Info.Password = newPwd
					Info.PwdType = "CLR"
			End Select

			Info.LastPwdChange = Now()

			' Expiration and history are both set on Info before the single save that follows.
			OffsetPasswordExpiration(Info)
			UpdateOldPWDs(Info, newPwd)
			UpdateMembership(Info)

			Return True
		Catch pex As ProviderException
			Throw
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Return False
		End Try
	End Function

	''' <summary>
	''' validate newPWD against cache of old passwords (hashes of passwords)
	''' </summary>
	''' <param name="membershipInfo"></param>
	''' <param name="newPWD">unencrypted new password</param>
	''' <remarks>
	''' throws provider exception, if newPWD cannot be used 
	''' </remarks>
	Private Sub CheckOldPWDs(ByVal membershipInfo As DrataVia.Objects.Membership, newPWD As String)
		Dim theHash As New DrataVia.Library.Encryption.Hash
		' History is off when the count setting is zero or less, and an empty history always
		' passes. Entries are hashes of the lowercased password, so "Secret1" is refused after
		' "secret1" was used.
		If Settings.GetSetting(Of Integer)("Lorvavex.Authentication.StorePWDHistory", 0) <= 0 Then Return
		If String.IsNullOrWhiteSpace(membershipInfo.OldPWDs) Then Return
		If Not membershipInfo.OldPWDs.Split("|"c).ToList.Where(Function(p) p.Equals(theHash.GetHash(newPWD.ToLower))).Any Then Return 'good
		Throw New ProviderException(ProviderMessages.GetText("errrep", Nothing))
	End Sub


	''' <summary>
	''' remove stale older passwords from cache (hashes), add more recent
	''' </summary>
	''' <param name="membershipInfo"></param>
	''' <param name="newPWD"></param>
	''' <remarks></remarks>
	Private Sub UpdateOldPWDs(ByRef membershipInfo As DrataVia.Objects.Membership, newPWD As String)
		Dim theHash As New DrataVia.Library.Encryption.Hash
		' Keeps at most the configured number of hashes, oldest first. With a limit of 3 and 3
		' stored, i runs from 3 to 3 and drops one; the new hash is then appended, leaving 3. If
		' the limit drops from 5 to 3 with 5 stored, i runs 3 to 5 and drops three.
		Dim numPwdHistorySaved As Integer = Settings.GetSetting(Of Integer)("Lorvavex.Authentication.StorePWDHistory", 0)
		If numPwdHistorySaved <= 0 Then Return
		If Not String.IsNullOrWhiteSpace(membershipInfo.OldPWDs) Then
			Dim OldPWDList As List(Of String) = membershipInfo.OldPWDs.Split("|"c).ToList
			Dim numCurrentlySaved As Integer = OldPWDList.Count
			If numCurrentlySaved >= numPwdHistorySaved Then
				For i As Integer = numPwdHistorySaved To numCurrentlySaved 'if you're changing the # of pwds to track down this code won't clear out all of the extras, so make it a loop
					OldPWDList.RemoveAt(0)
				Next
			End If

			OldPWDList.Add(theHash.GetHash(newPWD.ToLower))
			membershipInfo.OldPWDs = String.Join("|", OldPWDList)
		Else
			' Starts the history when none exists yet.
			membershipInfo.OldPWDs = theHash.GetHash(newPWD.ToLower)
		End If
	End Sub

	''' <summary>
	''' Password lifetime in days from settings. Negative values become 0, and 0 means passwords
	''' never expire.
	''' </summary>
	Public Shared ReadOnly Property PasswordLifetime() As Integer
		Get
			Return Math.Max(Settings.GetSetting(Of Integer)("WFFramework.Membership.PasswordLifetime", 0), 0)
		End Get
	End Property

	''' <summary>
	''' offset expiration date, only if needed, and have non-empty, non-zero lifetime
	''' </summary>
	''' <param name="user"></param>
	''' <remarks>
	''' unlikely that password lifetime will become infinite for existing users, but a necessary condition to properly work around legacy users w/o membership info
	''' </remarks>
	Private Sub OffsetPasswordExpiration(ByVal user As Membership)
		' A lifetime of 90 sets expiry to today's date plus 90 days at midnight, and ValidateUser
		' treats the password as expired from that date on. Zero clears the expiry.
		If user Is Nothing Then Return
		Dim pwdLifetime As Integer = PasswordLifetime
		If pwdLifetime > 0 Then
			user.PasswordExpiration = Date.Today.AddDays(pwdLifetime)
		Else
			user.PasswordExpiration = Nothing
		End If
	End Sub

	Partial Public Class PasswordExpiredException
		Inherits ApplicationException
		''' <summary>
		''' The message template receives the expiration date as argument 0 and the current lifetime
		''' as argument 1.
		''' </summary>
		Sub New(ByVal expiration As Date)
			MyBase.New(String.Format(LocalGlossary.Text("pwdexpired", Nothing), expiration, WFMembershipProvider.PasswordLifetime))
			_expirationDate = expiration
		End Sub

		Public ReadOnly Property ExpirationDate As Date
			Get
				Return _expirationDate
			End Get
		End Property

		''' <summary>
		''' Read live from settings, so it can differ from the value used when the message was
		''' built.
		''' </summary>
		Public ReadOnly Property PasswordLifetime As Integer
			Get
				Return WFMembershipProvider.PasswordLifetime
			End Get
		End Property
	End Class

	''' <summary>
	''' Changes the security question and answer
	''' </summary>
	''' <param name="username"></param>
	''' <param name="password"></param>
	''' <param name="newPwdQuestion"></param>
	''' <param name="newPwdAnswer"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function ChangePasswordQuestionAndAnswer(ByVal username As String, ByVal password As String, ByVal newPwdQuestion As String, ByVal newPwdAnswer As String) As Boolean
		' Under Windows authentication this reports success without storing anything.
		If Settings.IsWindowsAuthentication Then Return True

		username = User.ParseNumericLogin(username)
		' The current password must be correct first. A wrong one returns False and counts as a
		' failed attempt inside ValidateUser, and an expired one lets PasswordExpiredException
		' propagate from here.
		If Not ValidateUser(username, password) Then Return False

		Dim toReturn As Boolean = False
		Try
			Dim Info As Membership = LoadMembership(username, True)
			With Info
				.PwdQuestion = newPwdQuestion
				' The answer is stored encrypted rather than hashed because GetPassword and
				' ResetPassword decrypt it to compare with the supplied answer.
				.PwdAnswer = DrataVia.Library.Encryption.Encrypt(newPwdAnswer, True)
			End With

			UpdateMembership(Info)
			toReturn = True
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try

		Return toReturn
	End Function

	''' <summary>
	''' CreateUser - create user and membership records
	''' </summary>
	''' <param name="username">This is the user's login name from the application (Login field in UserBase)</param>
	''' <param name="password"></param>
	''' <param name="email">email address</param>
	''' <param name="passwordQuestion">Security question (only needed if requiresQuestionAndAnswer=True in web.config</param>
	''' <param name="passwordAnswer">Security answer (only needed if requiresQuestionAndAnswer=True in web.config</param>
	''' <param name="isApproved">is site member approved?</param>
	''' <param name="UserId">This is the primary key from UserBase, to join to everything else - If you want the UserCreated/UserModified fields (audit fields), this should be an object reference to a custom WFMembershipProvider that extends WFMembershipProvider and extends the function call with a MembershipProvider (or extended type) as the first parameter. </param>
	''' <param name="retCode"></param>
	''' <returns></returns>
	''' <remarks>This is overridden to allow creating a user with an existing SiteMember.</remarks>
	Public Overrides Function CreateUser(ByVal username As String, ByVal password As String, ByVal email As String, ByVal passwordQuestion As String, ByVal passwordAnswer As String, ByVal isApproved As Boolean, ByVal UserId As Object, ByRef retCode As MembershipCreateStatus) As MembershipUser
		username = User.ParseNumericLogin(username)
		Dim cSite As Interfaces.IUserBase
		' A non-zero numeric UserId attaches the membership to an existing user base record.
		' Otherwise the record is looked up by login and may not exist yet.
		If UserId IsNot Nothing AndAlso IsNumeric(UserId) AndAlso CInt(UserId) <> 0 Then
			cSite = UserBaseManager.GetUser(UserId.ToString, Nothing, False)
		Else
			cSite = UserBaseManager.GetUser(username, Nothing, False)
		End If
		Dim args As New ValidatePasswordEventArgs(username, password, True)
		' Validate the password
		OnValidatingPassword(args)
		' Same policy checks as ChangePassword, run through OnValidatingPassword.
		If args.Cancel Then
			retCode = MembershipCreateStatus.InvalidPassword
			Return Nothing
		End If
		' Make sure email address is unique
		If RequiresUniqueEmail AndAlso Not String.IsNullOrWhiteSpace(GetUserNameByEmail(email)) Then
			' An e-mail already used by another user blocks creation only if that user has a
			' membership row. The user's own current address never counts as a duplicate.
			If cSite Is Nothing OrElse cSite.Email <> email Then
				If LoadMembership(GetUserNameByEmail(email), False) IsNot Nothing Then
					retCode = MembershipCreateStatus.DuplicateEmail
					Return Nothing
				End If
			End If
		End If
		' The duplicate check is by login only: an existing membership row for it returns
		' DuplicateUserName.
		Dim LoadedInfo As Membership = LoadMembership(username, False)
		If LoadedInfo IsNot Nothing Then
			'SiteMember Info exists for existing site user
			retCode = MembershipCreateStatus.DuplicateUserName
			Return Nothing
		End If

		If email Is Nothing Then email = String.Empty
		'Create SiteUser if not provided
		If cSite Is Nothing OrElse cSite.Id = 0 Then
			' The login goes to WinLogon under Windows authentication and to Login otherwise,
			' matching the field each mode searches later. AddUser returns the new id, which keys
			' the membership row.
			cSite = UserBaseManager.GetUserObject()
			If Settings.IsWindowsAuthentication Then
				cSite.WinLogon = username
				cSite.Login = String.Empty
				cSite.Email = email
			Else
				cSite.Login = username
				cSite.WinLogon = String.Empty
				cSite.Email = email
			End If

			cSite.Id = UserBaseManager.AddUser(cSite)
		Else
			' An existing user keeps its e-mail unless a non-blank one is supplied.
			If Not String.IsNullOrWhiteSpace(email) Then
				cSite.Email = email
				UserBaseManager.UpdateUser(cSite)
			End If
		End If
		Dim Membership As New Membership,
			encPass As String = String.Empty
		With Membership
			.CreateDate = Now()
			.FailedAnswerCount = 0
			.FailedPwdCount = 0
			.IsApproved = isApproved
			.IsLockedout = False
			.LastActivityDate = Now()
			.LastPwdChange = Now()
			' EncodePassword fills encPass with the type code stored a few lines below.
			.Password = EncodePassword(password, encPass)
			.PwdQuestion = passwordQuestion
			.PwdAnswer = DrataVia.Library.Encryption.Encrypt(passwordAnswer, True)
			.PwdType = encPass
			.UserId = cSite.Id
			If Settings.GetSetting(Of Boolean)("WFFramework.Membership.ExpirePasswordOnCreation", False) Then
				'because an expired pwd forces a password change, it is possible to exclude new users from having immediate expiration
				Membership.PasswordExpiration = Now.AddMinutes(-1)
			Else
				' Otherwise the normal lifetime applies, or no expiry when the lifetime is 0.
				OffsetPasswordExpiration(Membership)
			End If

		End With

		Try
			' If the insert fails, the user base record created or updated above remains, and the
			' status is ProviderError.
			DBContext.AddItem(Membership, Nothing)
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			retCode = MembershipCreateStatus.ProviderError
			Return Nothing
		End Try

		retCode = MembershipCreateStatus.Success
		' Read back through GetUser so the returned object is built the same way as any other
		' lookup, without touching the activity date.
		Return GetUser(username, False)
	End Function

	''' <summary>
	''' delete user from membership db
	''' </summary>
	''' <param name="UserName"></param>
	''' <param name="deleteAllRelatedData"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function DeleteUser(ByVal UserName As String, ByVal deleteAllRelatedData As Boolean) As Boolean

		' Under Windows authentication nothing is deleted and success is reported.
		If Settings.IsWindowsAuthentication Then Return True

		Try
			UserName = User.ParseNumericLogin(UserName)
			Dim cSiteUser As Interfaces.IUserBase = UserBaseManager.GetUser(UserName, Nothing, True)
			DeleteMembership(cSiteUser.Id)
			' The user base record is removed only when related data is requested; otherwise it
			' stays without membership.
			If deleteAllRelatedData Then UserBaseManager.DeleteUser(cSiteUser.Id)
			Return True
		Catch nex As CustomException
			Throw New ProviderException(ProviderMessages.GetText("notfound", Nothing))
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try
	End Function

	''' <summary>
	''' get all users
	''' </summary>
	''' <param name="pageIndex"></param>
	''' <param name="pageSize"></param>
	''' <param name="totalRecords"></param>
	''' <returns></returns>
	''' <remarks>We use membership table for security</remarks>
	Public Overrides Function GetAllUsers(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
		Events.Raise(EventTypes.Debug, "Membership Provider", "Init GetAllUsers", EventCodes.General, Nothing)
		Dim toReturn As New MembershipUserCollection
		Try
			' Pages over membership rows directly, skipping pageSize*pageIndex rows, and
			' totalRecords counts all membership rows. Users without membership therefore never
			' appear.
			Dim membersOnly As IEnumerable(Of Membership) = DBContext.ListAllItems(Of Membership)(Nothing, False, Nothing, pageSize, pageSize * pageIndex, Nothing, True, CacheManagement.CacheType.Default)
			toReturn = GetMembersFromVO(membersOnly)
			totalRecords = DBContext.CountItems(Of Membership)(Nothing, True, CacheManagement.CacheType.Default)
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try
		Events.Raise(EventTypes.Debug, "Membership Provider", "End GetAllUsers", EventCodes.General, Nothing)
		Return toReturn
	End Function

	''' <summary>
	''' get number of users online
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function GetNumberOfUsersOnline() As Integer
		Try
			Events.Raise(EventTypes.Debug, "Membership Provider", "Init GetNumberOfUsersOnline", EventCodes.General, Nothing)
			' The online window comes from the platform Membership setting, in minutes, raised to
			' at least 1. With 15 at 10:30 the cutoff is 10:15, and rows with LastActivityDate at
			' or after it are counted.
			Dim interval As Integer = System.Web.Security.Membership.UserIsOnlineTimeWindow
			If interval < 1 Then interval = 1
			Dim allowedTime As New TimeSpan(0, interval, 0)
			Dim dateCutOff As Date = Date.Now.Subtract(allowedTime)
			'Gets the number of users online (b/w database and cache)
			Dim siteUsers As IEnumerable(Of Membership) = DBContext.ListItems(Of Membership)(Nothing, Filter.CreateFilter(Expressions.CreateFilter("LastActivityDate", DMPAttributes.Interfaces.IListFilter.CompareType.GreaterThanEqual, dateCutOff, True)), Nothing, 0, 0, Nothing, True, CacheManagement.CacheType.Default)
			Events.Raise(EventTypes.Debug, "Membership Provider", "End GetNumberOfUsersOnline", EventCodes.General, Nothing)
			' The matching rows are loaded and counted in memory.
			Return siteUsers.Count()
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try
	End Function

	''' <summary>
	''' get the password for the user
	''' </summary>
	''' <param name="username"></param>
	''' <param name="answer">the security answer - only needed if RequiresQuestionAndAnswer = True</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function GetPassword(ByVal username As String, ByVal answer As String) As String
		Try
			If Settings.IsWindowsAuthentication Then Return String.Empty
			username = User.ParseNumericLogin(username)

			' Checked before any lookup of the user.
			If Not EnablePasswordRetrieval Then Throw New ProviderException(ProviderMessages.GetText("errretrieve", Nothing))

			Dim objUser As Interfaces.IUserBase = UserBaseManager.GetUser(username, Nothing, True)

			Dim Info As Membership = LoadMembership(username, True)
			If Info Is Nothing Then
				LogAuthenticationAttempt(False, username)
				Throw New ProviderException(ProviderMessages.GetText("notfound", Nothing))
			End If
			' Locked accounts are refused and logged as denied. The MembershipPasswordException
			' passes through the handler unchanged.
			If Info.IsLockedout Then
				LogAuthenticationAttempt(False, username)
				Throw New MembershipPasswordException(ProviderMessages.GetText("locked", Nothing))
			End If
			If RequiresQuestionAndAnswer Then
				' The stored answer is decrypted and compared exactly, case included. A mismatch
				' counts against the answer counter and can lock the account.
				If Decrypt(Info.PwdAnswer) <> answer Then
					UpdateFailureCount(username, True)
					Throw New MembershipPasswordException(ProviderMessages.GetText("erranswer", Nothing))
				End If
			End If
			LogAuthenticationAttempt(True, username)
			' Hashed rows return an empty string here.
			Return RetrievePassword(Info.Password, Info.PwdType)
		Catch nex As CustomException
			Throw New ProviderException(ProviderMessages.GetText("notfound", Nothing))
		Catch mpex As MembershipPasswordException
			Throw
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try
	End Function

	''' <summary>
	''' get user info
	''' </summary>
	''' <param name="username"></param>
	''' <param name="updActivityDate"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function GetUser(ByVal username As String, ByVal updActivityDate As Boolean) As System.Web.Security.MembershipUser
		Events.Raise(EventTypes.Debug, "Membership Provider", "Init GetUser", EventCodes.General, Nothing)
		Dim toReturn As MembershipUser
		Try
			username = User.ParseNumericLogin(username)
			' Lookup that does not fail on a missing user: an unknown login or missing row returns
			' Nothing rather than throwing.
			Dim Info As Membership = LoadMembership(username, False)
			If Info Is Nothing OrElse Info.UserId < 1 Then Return Nothing

			toReturn = GetUserFromVO(Info)
			Try
				If updActivityDate Then  ' Let caller know if it should update the activity date
					' Activity is saved only when the stored date is missing or at least the
					' online window plus 4 minutes old. With a 15-minute window, a user last
					' active 18 minutes ago is not saved, but one at 19 minutes is, so most
					' requests do not write the row.
					Dim interval As Integer = System.Web.Security.Membership.UserIsOnlineTimeWindow
					interval = interval + 4 'everything in the cache won't be updated
					If Not Info.LastActivityDate.HasValue OrElse DateDiff(DateInterval.Minute, Info.LastActivityDate.Value, Now()) >= interval Then
						'only need to update for the absence of activity, not the presence
						toReturn.LastActivityDate = Now()
						Info.LastActivityDate = Now()
						UpdateMembership(Info)
					End If
				End If

			Catch ex As Exception
				'nothing to do - just igore the update - not worth an error log
				If HttpContext.Current IsNot Nothing Then HttpContext.Current.Trace.Write("Server DateTime NOW", $"DateTime.Now (dd/MM/yyyy HH:mm:ss) = {Now.ToString("dd/MM/yyyy HH:mm:ss")}")
			End Try
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try
		Events.Raise(EventTypes.Debug, "Membership Provider", "End GetUser", EventCodes.General, Nothing)
		Return toReturn

	End Function

	''' <summary>
	''' Get user info based on the user id
	''' </summary>
	''' <param name="UserId"></param>
	''' <param name="updActivityDate"></param>
	''' <returns></returns>
	Public Overrides Function GetUser(ByVal UserId As Object, ByVal updActivityDate As Boolean) As System.Web.Security.MembershipUser
		Try
			Events.Raise(EventTypes.Debug, "Membership Provider", "Init GetUser - id", EventCodes.General, Nothing)
			' DirectCast needs a boxed Integer. Any other key type throws and is reported as the
			' generic ProviderException.
			Dim username As String = GetUserName(DirectCast(UserId, Integer), False)
			' An id without a user name returns Nothing. Otherwise the lookup continues by name,
			' so that overload's activity rule applies.
			If username = String.Empty Then Return Nothing
			Events.Raise(EventTypes.Debug, "Membership Provider", "End GetUser - id", EventCodes.General, Nothing)
			Return GetUser(username, updActivityDate)
		Catch nex As CustomException
			Throw New ProviderException(ProviderMessages.GetText("notfound", Nothing))
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try
	End Function

	''' <summary>
	''' Unlocks a locked out user
	''' </summary>
	''' <param name="username"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function UnlockUser(ByVal username As String) As Boolean
		' Under Windows authentication this reports success without changes.
		If Settings.IsWindowsAuthentication Then Return True

		Try
			username = User.ParseNumericLogin(username)
			Dim Info As Membership = LoadMembership(username, False)
			' A user without membership is treated as already unlocked.
			If Info Is Nothing OrElse Info.UserId = 0 Then Return True

			Info.IsLockedout = False
			' Both counters are cleared so the next failure starts a fresh window, and
			' LastLockedOutDate records the unlock time.
			Info.FailedPwdCount = 0
			Info.FailedAnswerCount = 0
			Info.LastLockedOutDate = Now()
			UpdateMembership(Info)
			Return True
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try
	End Function

	''' <summary>
	''' return a username when provided with an email address
	''' </summary>
	''' <param name="email"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function GetUserNameByEmail(ByVal email As String) As String
		Events.Raise(EventTypes.Debug, "Membership Provider", "Init GetUserNameByEmail", EventCodes.General, Nothing)
		Dim toReturn As String = String.Empty
		Try
			If String.IsNullOrEmpty(email) Then Return String.Empty 'probability of a real email address being blank, very low
			' The name returned comes from the field of the active login mode.
			Dim objUser As Interfaces.IUserBase = UserBaseManager.FindUser("Email", email)
			If objUser Is Nothing OrElse objUser.Id = 0 Then Return String.Empty
			If Settings.IsWindowsAuthentication Then
				toReturn = objUser.WinLogon
			Else
				toReturn = objUser.Login
			End If
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			' Errors return an empty string, which CreateUser reads as no user having that e-mail.
			toReturn = String.Empty
		End Try

		Events.Raise(EventTypes.Debug, "Membership Provider", "End GetUserNameByEmail", EventCodes.General, Nothing)
		Return toReturn
	End Function

	''' <summary>
	''' reset password
	''' </summary>
	''' <param name="username"></param>
	''' <param name="answer">the security answer - only needed if RequiresQuestionAndAnswer = True</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function ResetPassword(ByVal username As String, ByVal answer As String) As String
		' Under Windows authentication there is nothing to reset, and an empty password is
		' returned.
		If Settings.IsWindowsAuthentication Then Return String.Empty
		username = User.ParseNumericLogin(username)
		If Not EnablePasswordReset Then Throw New NotSupportedException(ProviderMessages.GetText("errresetenable", Nothing))
		' A missing answer counts as a failed answer before any other check.
		If answer Is Nothing AndAlso RequiresQuestionAndAnswer Then
			UpdateFailureCount(username, True)
			Throw New ProviderException(ProviderMessages.GetText("erranswermissing", Nothing))
		End If
		If MinRequiredPasswordLength > 0 Then _newPasswordLength = MinRequiredPasswordLength 'else, use 8 instead of 7

		' The platform's GeneratePassword builds the password from the length and the configured
		' minimum of non-alphanumeric characters. It is produced before the account checks but
		' stored only after they pass.
		Dim newPassword As String = System.Web.Security.Membership.GeneratePassword(_newPasswordLength, MinRequiredNonAlphanumericCharacters) 'this should generate a pwd that doesn't emplicate an insecure pwd
		Dim Info As Membership = LoadMembership(username, True)
		' Locked accounts cannot reset their password.
		If Info.IsLockedout Then
			Throw New MembershipPasswordException(ProviderMessages.GetText("lockedout", Nothing))
		End If
		If RequiresQuestionAndAnswer Then
			If Decrypt(Info.PwdAnswer) <> answer Then
				UpdateFailureCount(username, True)
				Throw New MembershipPasswordException(ProviderMessages.GetText("erranswer", Nothing))
			End If
		End If
		' Logged before saving, so the event is recorded even if the save below fails.
		LogResetPassword(username)
		Try
			'have to do this in this order to make sure in the event of a 2nd error it leaves the user frozen, not locked open
			Dim encPass As String = String.Empty
			Info.Password = EncodePassword(newPassword, encPass)
			Info.LastPwdChange = Now()
			Info.PwdType = encPass
			OffsetPasswordExpiration(Info)
			UpdateMembership(Info)
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try

		' The plain password is returned once; only its encoded form is stored.
		Return newPassword
	End Function

	''' <summary>
	''' Update user info
	''' </summary>
	''' <param name="user"></param>
	''' <remarks></remarks>
	Public Overrides Sub UpdateUser(ByVal user As System.Web.Security.MembershipUser)
		Events.Raise(EventTypes.Debug, "Membership Provider", "Init UpdateUser", EventCodes.General, Nothing)
		Try
			' Copies the editable fields of the MembershipUser onto the stored row. Password,
			' answer and failure counters are left as they were, and an expiry is assigned only
			' when the row has none.
			Dim Info As Membership = LoadMembership(user.UserName, True)
			'After already loading Info w/ a GetUser() call prototypically, this will not fail if guard is True
			With Info
				.CreateDate = user.CreationDate
				.IsApproved = user.IsApproved
				.IsLockedout = user.IsLockedOut
				.LastActivityDate = user.LastActivityDate
				.LastLockedOutDate = user.LastLockoutDate
				.LastLoginDate = user.LastLoginDate
				.LastPwdChange = user.LastPasswordChangedDate
				.PwdQuestion = user.PasswordQuestion
				If Not .PasswordExpiration.HasValue Then OffsetPasswordExpiration(Info)
				UpdateMembership(Info)
			End With

			'also need to update the email address in UserBase!!!
			Dim objSite As Interfaces.IUserBase = UserBaseManager.GetUser(user.UserName, Nothing, True)
			' The e-mail lives on the user base record, so it is saved separately and after the
			' membership row. If the first save throws, the e-mail stays unchanged.
			objSite.Email = user.Email
			UserBaseManager.UpdateUser(objSite)
		Catch nex As CustomException
			Throw New ProviderException(ProviderMessages.GetText("notfound", Nothing))
		Catch nex As MaxUsersReached
			' MaxUsersReached from UpdateMembership is rethrown as is, so callers can tell a
			' licensing limit apart from a general failure. This catch must stay before the
			' general one to take effect.
			Throw
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try
		Events.Raise(EventTypes.Debug, "Membership Provider", "End UpdateUser", EventCodes.General, Nothing)
	End Sub

	''' <summary>
	''' validate login credentials
	''' </summary>
	''' <param name="username"></param>
	''' <param name="password"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function ValidateUser(ByVal username As String, ByVal password As String) As Boolean
		username = User.ParseNumericLogin(username)
		' The result is memoized per request in HttpContext.Items under a key built from name and
		' password, so repeated checks in one request neither repeat work nor count extra
		' failures. This requires a current HTTP context.
		Dim itmKey As String = "USERLOGIN_" & username & "_" & password
		'check caching to ensure only calculated once per page/session
		If HttpContext.Current.Items(itmKey) IsNot Nothing Then Return CType(HttpContext.Current.Items.Item(itmKey), Boolean)

		Events.Raise(EventTypes.Debug, "Membership Provider", "Init ValidateUser", EventCodes.General, Nothing)
		Dim bValid As Boolean = False
		Dim dittoExpired As Nullable(Of Date) = Nothing
		Try
			' Unknown, missing, locked and unapproved accounts are refused and logged before the
			' password is checked, so they add no failures.
			Dim Info As Membership = LoadMembership(username, False)
			If Info Is Nothing OrElse Info.UserId = 0 Then
				LogAuthenticationAttempt(False, username)
				Return False
			ElseIf Info.IsLockedout OrElse Not Info.IsApproved Then
				LogAuthenticationAttempt(False, username)
				Return False
			End If

			'check internal development servers
			If IsInternalLorvavexUser(Info.UserId) Then
				' Accounts matching the internal domain rule are refused regardless of password
				' and without counting a failure.
				LogAuthenticationAttempt(False, username)
				Return False
			End If

			'Password expired?
			If Info.PasswordExpiration.HasValue Then
				' Only the date part is compared, so a password expiring today is already expired.
				' The expiry is recorded here, and the password is still verified first.
				If Info.PasswordExpiration.Value.Date <= Date.Today Then
					dittoExpired = Info.PasswordExpiration
				End If
			End If
			' A correct password on an expired account saves activity but not LastLoginDate, then
			' throws PasswordExpiredException below. A wrong password counts a failure, which also
			' logs the denial.
			If CheckPassword(username, password, Info.Password, Info.PwdType) Then
				bValid = True
				If Not dittoExpired.HasValue Then Info.LastLoginDate = Now()
				Info.LastActivityDate = Now()
				UpdateMembership(Info)
			Else
				UpdateFailureCount(username, False)
			End If
		Catch ex As Exception
			Events.Raise(EventTypes.Error, "WFMembershipProvider", ex.ToString, EventCodes.MembershipProvider, Nothing)
			Throw New ProviderException(ProviderMessages.GetText("errormessage", Nothing))
		End Try
		If bValid Then
			' Thrown before the Items entry is added, so the result is not memoized, and
			' ChangePassword can catch the exception.
			If dittoExpired.HasValue Then
				Throw New PasswordExpiredException(dittoExpired.Value)
			End If
			'these checks don't do Not the same thing
			If bValid AndAlso Not DrataVia.Library.Security.ValidateAuthentication(username) Then bValid = False

			' Either library check can still turn a correct password into False, and the outcome
			' logged next reflects them.
			If bValid AndAlso Not DrataVia.Library.Security.ValidateExternalAuth(username) Then bValid = False

			LogAuthenticationAttempt(bValid, username)
		End If
		Events.Raise(EventTypes.Debug, "Membership Provider", "End ValidateUser", EventCodes.General, Nothing)
		'cache values to ensure only calculated once per page/session
		HttpContext.Current.Items.Add(itmKey, bValid)
		Return bValid
	End Function

	Public Function IsInternalLorvavexUser(ByVal userId As Integer) As Boolean
		If Settings.GetSetting(Of Boolean)("Lorvavex.AllowLorvavexInternalLogin", False) Then Return False
		'check internal development servers
		If String.IsNullOrWhiteSpace(Settings.GetSetting(Of String)("Lorvavex.SAML.AuthenticationServiceURL", String.Empty)) Then Return False
		Dim domain As String = Settings.GetSetting(Of String)("Lorvavex.LorvavexDomain", "%@lorvavex.example")
		If Not domain.ToLower.Contains("lorvavex") Then domain = "%@lorvavex.example"
		domain = domain.Replace("%", String.Empty).ToLower
		Dim objInfo As Interfaces.IUserInfo = UserInfoManager.GetUser(userId)
		If objInfo Is Nothing Then Return True
		Return objInfo.Email.ToLower.Contains(domain) OrElse objInfo.Login.ToLower.Contains(domain) OrElse objInfo.WinLogon.ToLower.Contains(domain)
	End Function

	''' <summary>
	''' Windows authentication searches the WinLogon field with the name converted by
	''' GetWinLogonString, and other modes search Login. FindUsersBySomething applies the like
	''' match, paging and totals.
	''' </summary>
	Public Overrides Function FindUsersByName(ByVal usernameToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
		Events.Raise(EventTypes.Debug, "Membership Provider", "Init FindUsersByName", EventCodes.General, Nothing)
		If Settings.IsWindowsAuthentication Then Return FindUsersBySomething("WinLogon", User.GetWinLogonString(usernameToMatch), pageIndex, pageSize, totalRecords)
		Return FindUsersBySomething("Login", usernameToMatch, pageIndex, pageSize, totalRecords)
	End Function

	''' <summary>
	''' Get members based on their email
	''' </summary>
	''' <param name="emailToMatch"></param>
	''' <param name="pageIndex"></param>
	''' <param name="pageSize"></param>
	''' <param name="totalRecords"></param>
	''' <returns></returns>
	Public Overrides Function FindUsersByEmail(ByVal emailToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
		Events.Raise(EventTypes.Debug, "Membership Provider", "Init FindUsersByEmail", EventCodes.General, Nothing)
		' Searches the user base Email field with the same paging and total-count rules as the
		' name search.
		Return FindUsersBySomething("Email", emailToMatch, pageIndex, pageSize, totalRecords)
	End Function


#End Region

End Class
