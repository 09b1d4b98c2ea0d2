' Pairs a deadline (Prazo) with an optional execution date, Nothing when unset.
Imports System.ComponentModel.Composition
Namespace Execucao
Public Class AcaoPrazo
	Property Prazo As Prazo
	Public Property DataExecucao As Nullable(Of Date)
End Class
End Namespace
