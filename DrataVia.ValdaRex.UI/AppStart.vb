''' <summary>
''' The PreApplicationStartMethod of the portal (AssemblyInfo.vb): registers the modules that set up
''' the routes before the first request, KinguAppLoader (theme and setup routes) and the Web API
''' loader of DrataVia.Api (ZallavanAppLoader).
''' </summary>
Public NotInheritable Class AppStart

    Public Shared Sub PreStart()
        KinguAppLoader.PreStart()
        DrataVia.Api.ZallavanAppLoader.PreStart()
    End Sub

End Class
