Imports System.Globalization
Imports System.Web.Http

''' <summary>
''' The actions of the Lorvavex mobile controller (routes "api/lorvavex/settings|about|map" of
''' LorvavexAppLoader): what the mobile app reads at start and its map.
''' </summary>
<LorvavexApiExceptionFilter>
Partial Public Class LorvavexMobileController

    ''' <summary>
    ''' GET api/lorvavex/settings/: the mobile configuration (theme, menus, inbox sort and details).
    ''' </summary>
    <HttpGet>
    Public Function GetSettings() As Objects.MobileConfig
        Return MobileConfig.GetConfig()
    End Function

    ''' <summary>
    ''' GET api/lorvavex/about/: the release of the workflow services.
    ''' </summary>
    <HttpGet>
    Public Function About() As Object
        Dim release = GetProductRelease()
        Return New With {.Product = release.ProductName, .Version = release.ProductVersion, .FileVersion = release.FileVersion, .Copyright = release.LegalCopyright}
    End Function

    ''' <summary>
    ''' GET api/lorvavex/map/{key}/{coord}/: the places that map provider key lists around coord
    ''' ("latitude,longitude", invariant culture).
    ''' </summary>
    <HttpGet>
    Public Function GetMap(key As String, coord As String) As IEnumerable(Of Objects.MobileMapProvider.MobilePlace)
        Dim parts = If(coord, String.Empty).Split(","c)
        Dim latitude, longitude As Double
        If parts.Length <> 2 OrElse Not Double.TryParse(parts(0), NumberStyles.Float, CultureInfo.InvariantCulture, latitude) OrElse Not Double.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, longitude) Then Return Nothing
        Return Domain.Extentions.MobileMapProvider.ListPlaces(key, latitude, longitude)
    End Function

End Class
