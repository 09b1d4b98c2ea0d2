' Declares what a registration control exposes: events reporting the outcome of a user
' registration and of sending its confirmation message, and a way to hide named child controls.
Namespace Content
	Public Interface IRegistrationEvents
		Event UserRegistrationCompleted(ByVal userId As Integer, ByVal execFailed As Boolean, ByVal execMessage As String, ByVal IsNewUser As Boolean)
		Event SendRegistrationCompletedMessage(ByVal execFailed As Boolean, ByVal execMessage As String)
		Sub HideControls(ByVal controlNames As IEnumerable(Of String))
	End Interface
End Namespace
