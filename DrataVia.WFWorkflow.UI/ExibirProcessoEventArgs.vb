''' <summary>
''' Event data that carries only the identifier of a process to display.
''' </summary>
Friend Class ExibirProcessoEventArgs
	Inherits EventArgs

	Friend Property ProcessoId() As Integer
End Class
