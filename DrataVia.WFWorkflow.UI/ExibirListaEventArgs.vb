''' <summary>
''' Event data for a request to show a list, carrying process, step, user and SLA identifiers, a
''' user-attachment filter, a referrer and manager process and step identifiers.
''' </summary>
Friend Class ExibirListaEventArgs
	Inherits EventArgs

	Friend Property ProcessoId() As Integer
	Friend Property EtapaId() As Integer
	Friend Property UserId() As Integer
	Friend Property SelUser() As UserType

	Friend Enum UserType
		NotSet = 0
		All = 1
		Attached = 2
		NotAttached = 3
	End Enum
	Friend Property SLAEtapaId() As Integer
	Friend Property SLAItemId() As Integer
	Friend Property Referrer() As String
	Friend Property GestorProcessoId() As Integer
	Friend Property GestorEtapaId() As Integer

End Class
