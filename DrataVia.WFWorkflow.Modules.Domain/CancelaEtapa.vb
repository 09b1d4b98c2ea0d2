' Moves a per-activity step-cancellation record into the activity's own configuration, and offers
' read, create, update and delete for that record. Every data method first calls IsConfigured,
' which requires a module found by a fixed key and with non-blank AssemblyInfo. When that check
' fails, reads give Nothing and writes do nothing.
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement

Public Module CancelaEtapa
    Public Sub FixCompatibility(ByRef actInfo As WFWorkflow.Objects.Atividade)
        Dim customInfo = GetInfo(actInfo.Id)
        If customInfo Is Nothing OrElse customInfo.EtapaId = 0 Then Return

        ' EtapaId -1 means all steps. Any other nonzero value, for example 12, gives stepsel
        ' "some" with stepIds "12".
        If customInfo.EtapaId = -1 Then
            actInfo.GravaConfiguracao("stepsel", "all")
        Else
            actInfo.GravaConfiguracao("stepsel", "some")
            actInfo.GravaConfiguracao("stepIds", customInfo.EtapaId.ToString)
        End If

        WFWorkflow.Services.Processo.Configuration.Atividade.Update(actInfo)

        ' The record is deleted only after the activity is saved, so an Update that throws leaves
        ' the record in place. Once a migration finishes, later calls find no record and return
        ' early.
        Delete(actInfo.Id)
    End Sub

    Public Function GetInfo(ByVal itemId As Integer) As Objects.CancelaEtapa
        If Not IsConfigured() Then Return Nothing

        Dim ItemInfo As Objects.CancelaEtapa = DBContext.GetItem(Of Objects.CancelaEtapa)(itemId, Nothing, Nothing, CacheType.SessionCache)
        Return ItemInfo

    End Function

    Public Sub Delete(ByVal itemId As Integer)
        If Not IsConfigured() Then Return

        DBContext.DeleteItem(Of Objects.CancelaEtapa)(itemId.ToString, String.Empty, False)

    End Sub
    ''' <summary>
    ''' Adds new information
    ''' </summary>
    Public Function Create(ByRef ItemInfo As Objects.CancelaEtapa) As Integer
        ' Returns 0, the Integer value of Nothing, when the module is absent.
        If Not IsConfigured() Then Return Nothing

        DBContext.AddItem(Of Objects.CancelaEtapa)(ItemInfo)

        Return ItemInfo.AtividadeId

    End Function

    Public Sub Update(ByVal ItemInfo As Objects.CancelaEtapa)
        If Not IsConfigured() Then Return

        DBContext.UpdateItem(Of Objects.CancelaEtapa)(ItemInfo)
    End Sub

    Private Function IsConfigured() As Boolean
        Dim moduleInfo = WFWorkflow.Services.Configuration.Modulo.GetInfo("E51338A3-AB25-4f4a-9B0E-9E5A231A8233")
        If moduleInfo Is Nothing OrElse String.IsNullOrWhiteSpace(moduleInfo.AssemblyInfo) Then
            Return False
        End If

        Return True
    End Function
End Module
