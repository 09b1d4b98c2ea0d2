''' <summary>
''' Passes list, read, save, remove and set-default calls for a process's GPS views straight to
''' Domain.ProcessGPSView, adding no checks. Unlike GPS.ListURLs, listing here applies no per-user
''' access filtering, so callers see every stored view.
''' </summary>
Public Module ProcessGPSView
  Public Function List(processId As Integer) As IEnumerable(Of DrataVia.WFWorkflow.Objects.ProcessGPSView)
    Return DrataVia.WFWorkflow.Domain.ProcessGPSView.List(processId)
  End Function

  Public Function Read(id As Integer) As DrataVia.WFWorkflow.Objects.ProcessGPSView
    Return DrataVia.WFWorkflow.Domain.ProcessGPSView.Read(id)
  End Function

  Public Sub Save(item As DrataVia.WFWorkflow.Objects.ProcessGPSView)
    DrataVia.WFWorkflow.Domain.ProcessGPSView.Save(item)
  End Sub

  Public Sub Remove(id As Integer)
    DrataVia.WFWorkflow.Domain.ProcessGPSView.Remove(id)
  End Sub

  Public Sub SetDefault(id As Integer)
    DrataVia.WFWorkflow.Domain.ProcessGPSView.SetDefault(id)
  End Sub

End Module
