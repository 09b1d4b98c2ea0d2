' Exposes the mobile configuration as shared calls that forward, unchanged and without checks, to
' the domain layer's provider list, config read and config save.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Domain.Extentions
Imports wfd = DrataVia.WFWorkflow.Domain
Public Class MobileConfig
    Public Shared Function ListProviders() As IEnumerable(Of KeyValuePair(Of String, String))
        Return wfd.Extentions.MobileMapProvider.ListProviders
    End Function
    Public Shared Function GetConfig() As Objects.MobileConfig
        Return wfd.MobileConfig.GetConfig
    End Function
    Public Shared Sub Save(ByVal config As Objects.MobileConfig)
        wfd.MobileConfig.Save(config)
    End Sub
End Class
