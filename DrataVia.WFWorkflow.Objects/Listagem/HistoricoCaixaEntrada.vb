' Inbox history record: a Historico extended with a process id, a process name and a finished
' flag, with Id redeclared.
Namespace Listagem
<Serializable()>
Public Class HistoricoCaixaEntrada
	Inherits Historico

	Public Overloads Property Id() As Integer
	Public Property ProcessoId() As Integer
	Public Property NomeProcesso() As String
	Public Property Finalizado() As Boolean
End Class

End Namespace
