Imports Newtonsoft.Json

Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.PortalCore.MixPanel
Namespace MixPanel

	Public Class NSMDetailProvider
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
				Return "WorkflowNSMDetail"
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
				' GetData returns Nothing until ProcessData has saved a snapshot. The fallback
				' then reports zero counts and leaves NSMInfo as Nothing, which serializes as
				' null.
				Dim Data = PrepareData.GetData()
				If Data Is Nothing Then
					Data = New MixPanelResult() With { _
							 .ActiveItems = 0, _
							 .ClosedItems = 0 _
						 }
				End If

				Return JsonConvert.SerializeObject(Data)

			Catch ex As Exception
				' Errors are logged and Nothing is returned instead of rethrown, so a failed read
				' does not stop the page load.
				Monitoring.Events.Raise(EventTypes.Errors, "MixPanel.WorkflowProvider", ex.ToString, EventCodes.MixPanelInternalError, Nothing)
				Return Nothing
			End Try
		End Function
	End Class
End Namespace
