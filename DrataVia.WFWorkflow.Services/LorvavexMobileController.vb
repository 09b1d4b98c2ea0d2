Imports DrataVia.Api

''' <summary>
''' The Lorvavex mobile controller (routes "api/lorvavex/settings|about|map" of LorvavexAppLoader).
''' Here it holds the release of the workflow services that the mobile pages show.
''' </summary>
Partial Public Class LorvavexMobileController
    Inherits WFApiController

    ''' <summary>
    ''' File version information of this assembly (DrataVia.WFWorkflow.Services.dll).
    ''' </summary>
    Public Shared Function GetProductRelease() As System.Diagnostics.FileVersionInfo
        Return System.Diagnostics.FileVersionInfo.GetVersionInfo(GetType(LorvavexMobileController).Assembly.Location)
    End Function

End Class
