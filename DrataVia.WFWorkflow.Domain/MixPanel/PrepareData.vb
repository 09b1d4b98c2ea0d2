' Builds a workflow usage snapshot and stores it as a JSON config entry, then reads that snapshot
' back for the MixPanel providers. ProcessData runs the wpr_MixPanelInfo procedure, takes the
' active and closed totals from the first table, and merges the per-process counts from the next
' two tables. It keeps only processes whose details can be loaded. GetData returns Nothing until
' ProcessData has saved a snapshot under the same config type and id.
Imports Newtonsoft.Json

Imports DrataVia.DataAccess
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.PortalCore.MixPanel
Imports DrataVia.WFWorkflow.Objects
Namespace MixPanel
	Public Class PrepareData


		Public Shared Sub ProcessData()
			Dim cmd As New Controls.DACommand() With {.CommandText = "wpr_MixPanelInfo", .CommandType = CommandType.StoredProcedure}
			Dim result = DAContext.ExecuteDataSet("WFWorkflow", cmd, "")

			If result IsNot Nothing Then
				Dim Data As New MixPanelResult()
				' The procedure result must hold at least three tables; only the first row of
				' table 0 is read for the totals.
				Dim t = result.Tables(0)
				If t.Rows.Count = 0 Then
					Data.ActiveItems = 0
					Data.ClosedItems = 0
				Else
					Dim row = t.Rows(0)

					Data.ActiveItems = GetInt(row("ACTIVEITEMS"))
					Data.ClosedItems = GetInt(row("CLOSEDITEMS"))
				End If

				Dim NSMInfo As New List(Of MixPanelResult.NSMData)
				Dim NSMValues As New Dictionary(Of Integer, Integer)
				' Both tables feed one dictionary, so counts for the same origin process add up: a
				' row for process 5 with 3 items in table 1 and one with 4 items in table 2 give 5
				' → 7.
				ProcessCounters(NSMValues, result.Tables(1))
				ProcessCounters(NSMValues, result.Tables(2))

				If NSMValues.Keys.Count > 0 Then
					Dim Info As Objects.Processo
					For Each ProcID In NSMValues.Keys
						' A process whose details return Nothing is left out, so its items count
						' toward neither the list nor the derived totals.
						Info = Processo.GetInfo(ProcID)

						If Info IsNot Nothing Then
							NSMInfo.Add(New MixPanelResult.NSMData With {.ProcessID = ProcID,
										.ProcessName = Info.Nome,
										.Last30DaysItems = NSMValues(ProcID)})
						End If
					Next
				End If

				Data.NSMInfo = NSMInfo


				' This type and id pair must match the one GetData looks up, or the snapshot is
				' never read back.
				Dim Config As New Objects.LorvavexConfig() With {.ConfigType = "MIXPANEL_WORKFLOWDATA", .ConfigData = JsonConvert.SerializeObject(Data), .ConfigId = 999}
				LorvavexConfig.SaveInfo(Config)
			End If
		End Sub

		''' <summary>
		''' Pegar o ?ltimo c?lculo de MixPanel
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Shared Function GetData() As MixPanelResult
			' Nothing here or empty ConfigData means no snapshot has been saved yet, and callers
			' fall back to zero counts.
			Dim Info = LorvavexConfig.GetInfo("MIXPANEL_WORKFLOWDATA", 999)

			If Info Is Nothing OrElse String.IsNullOrWhiteSpace(Info.ConfigData) Then
				Return Nothing
			End If

			Return JsonConvert.DeserializeObject(Of MixPanelResult)(Info.ConfigData)
		End Function

		Private Shared Sub ProcessCounters(ByRef NSMValues As Dictionary(Of Integer, Integer), NSMData As DataTable)
			Dim ItemProcID As Integer
			Dim Counters As Integer

			If NSMData.Rows.Count > 0 Then
				For Each row As DataRow In NSMData.Rows
					ItemProcID = GetInt(row("IWF_N_PRO_ORIGEM"))
					Counters = GetInt(row("ITEMS"))

					' Rows whose origin process is 0 or DBNull (GetInt turns DBNull into 0) are
					' skipped.
					If ItemProcID <> 0 Then
						'tem processo origem, ent?o soma valores de quem tenha relacionamento com este processo
						If NSMValues.ContainsKey(ItemProcID) Then
							'?dito
							NSMValues(ItemProcID) += Counters
						Else
							'inclui
							NSMValues.Add(ItemProcID, Counters)
						End If
					End If
				Next
			End If
		End Sub

		Private Shared Function GetInt(value As Object) As Integer
			' DBNull becomes 0; any other value goes through CInt, which throws if it cannot
			' convert.
			If IsDBNull(value) Then
				Return 0
			End If

			Return CInt(value)
		End Function
	End Class

	<Serializable>
	Public Class MixPanelResult
		Public Property ActiveItems As Integer
		Public Property ClosedItems As Integer

		Public Property NSMInfo As List(Of NSMData)

		<Serializable>
		Public Class NSMData
			Public Property ProcessID As Integer
			Public Property ProcessName As String
			Public Property Last30DaysItems As Integer
		End Class
	End Class
End Namespace
