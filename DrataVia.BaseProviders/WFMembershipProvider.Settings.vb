Imports System.Web.Security

''' <summary>
''' The provider settings read from the membership section in Initialize, with the same defaults,
''' and the glossary its messages come from.
''' </summary>
Partial Public Class WFMembershipProvider

#Region "Provider Settings"
	Private _EnablePasswordRetrieval As Boolean = True
	Private _RequiresQuestionAndAnswer As Boolean = False
	Private _RequiresUniqueEmail As Boolean = True
	Private _MaxInvalidPasswordAttempts As Integer = 5
	Private _PasswordAttemptWindow As Integer = 10
	Private _PasswordFormat As MembershipPasswordFormat = MembershipPasswordFormat.Encrypted
	Private _MinRequiredNonAlphanumericCharacters As Integer = 0
	Private _MinRequiredPasswordLength As Integer = 7
	Private _PasswordStrengthRegularExpression As String = String.Empty
	Private ProviderMessages As LocalGlossary = New LocalGlossary
#End Region

	Partial Public Class PasswordExpiredException
		Private _expirationDate As Date
	End Class

End Class
