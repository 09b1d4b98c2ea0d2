' Exposes one shared LocalGlossary for text lookups by key.
Namespace Management
	Public Class MngGlossary

		Private Shared MyGlossary As New LocalGlossary

		Public Shared Function GetText(TextKey As String) As String
			Return MyGlossary.GetText(TextKey, Nothing)
		End Function
	End Class
End Namespace
