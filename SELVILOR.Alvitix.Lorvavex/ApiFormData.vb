''' <summary>
''' Carries a trigger name, form and item ids, and untyped form data.
''' </summary>
Public Class ApiFormData

	Public Property Trigger As String

	Public Property FormId As Integer

	Public Property ItemId As Integer

	Public Property Data As Object


End Class
