' Produces the MixPanel page-load payload for workflow data as object text built line by line. It
' reads the stored snapshot from PrepareData.GetData and uses zero counts when none exists. It
' adds a live count of active processes, then derives the per-process totals from the snapshot's
' NSMInfo list. Any exception is reported as an error event, and the method returns Nothing.
Imports System.Text

Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.PortalCore.MixPanel
Imports DrataVia.WFWorkflow.Objects
Namespace MixPanel

	Public Class WorkflowProvider
		Inherits ProviderBase
		''' ----------------------------------------------------------------------------- 
		''' <summary>
		''' The name of the provider
		''' </summary>
		''' <value>A string representing the name of the provider.</value>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
		Public Overrides ReadOnly Property ProviderName As String
			Get
				Return "WorkflowInfo"
			End Get
		End Property

		Public Overrides ReadOnly Property EventCategory As String
			Get
				Return "Lorvavex.Pages"
			End Get
		End Property

		Public Overrides ReadOnly Property EventName As String
			Get
				Return "PageLoad"
			End Get
		End Property
		''' <summary>
		''' Method responsible to get event default properties
		''' </summary>
		''' <param name="eventObject">The relative object associated to the event (if applicable)</param>
		''' <returns>JSON object containing the event default properties</returns>
		''' <remarks></remarks>
		Public Overrides Function GetEventScript(eventObject As Object) As String
			Try
				Dim Data = PrepareData.GetData()
				' With no snapshot, NSMInfo stays Nothing, so both helpers below return 0.
				If Data Is Nothing Then
					Data = New MixPanelResult() With { _
							 .ActiveItems = 0, _
							 .ClosedItems = 0 _
						 }
				End If

				Dim Result As New StringBuilder("{")
				' Only this value is queried on each call; all other values come from the last
				' saved snapshot.
				Result.AppendLine($"activeProcesses:{Processo.ListCount(True)},")
				Result.AppendLine($"totalActiveItems:{Data.ActiveItems},")
				Result.AppendLine($"totalClosedItems:{Data.ClosedItems},")
				' Summed from NSMInfo: entries with 7 and 2 items give 9.
				Result.AppendLine($"totalItemsCreated:{GetTotalCount(Data)},")
				Result.AppendLine($"processesNSM:{GetNSMCount(Data)},")
				Result.Append("}")

				Return Result.ToString

			Catch ex As Exception
				Monitoring.Events.Raise(EventTypes.Errors, "MixPanel.WorkflowProvider", ex.ToString, EventCodes.MixPanelInternalError, Nothing)
				Return Nothing
			End Try
		End Function

		Private Function GetTotalCount(mprData As MixPanelResult) As Integer
			If mprData.NSMInfo Is Nothing Then
				Return 0
			Else
				' Adds Last30DaysItems across every process kept in the snapshot.
				Return mprData.NSMInfo.Select(Function(i) i.Last30DaysItems).Sum()
			End If
		End Function

		Private Function GetNSMCount(mprData As MixPanelResult) As Integer
			If mprData.NSMInfo Is Nothing Then
				Return 0
			Else
				' Counts the processes that were kept in the snapshot, one per list entry.
				Return mprData.NSMInfo.Select(Function(i) i).Count()
			End If
		End Function
	End Class
End Namespace
