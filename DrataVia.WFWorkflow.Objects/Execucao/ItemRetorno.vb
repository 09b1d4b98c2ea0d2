' Summarises a processing run as four status counters plus a list of per-item results, each
' carrying an id, name, status and return parameters.
Imports System.Collections.Generic
Imports DrataVia.WFWorkflow.Objects.Constantes
Namespace Execucao
<Serializable>
Public Class RetornoProcessamento
    Public Property ErrorItemCount As Integer
    Public Property SuccessItemCount As Integer
    Public Property InterfaceErrorItemCount As Integer
    Public Property CancelledItemCount As Integer
    ''' <summary>
    ''' Not created here, so it is Nothing until assigned, and ProcessedCount comes from the
    ''' counters rather than from how many entries this list holds.
    ''' </summary>
    Public Items As IList(Of ItemRetorno)
	Public ReadOnly Property ProcessedCount As Integer
		Get
			' Computed on every read, never stored: 3 errors, 10 successes, 1 interface error and
			' 2 cancelled give 16 processed items.
			Return Me.ErrorItemCount + Me.SuccessItemCount + Me.InterfaceErrorItemCount + Me.CancelledItemCount
		End Get
	End Property
End Class
<Serializable>
Public Class ItemRetorno
    Public Property ItemId As Integer
    Public Property ItemName As String
    Public Property StatusRetorno As WFWorkflow.Objects.Constantes.StatusProcessamento
    Public Property ReturnParams As String
End Class
End Namespace
