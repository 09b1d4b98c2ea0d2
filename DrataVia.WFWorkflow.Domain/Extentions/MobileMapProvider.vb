' Gives shared access to the map providers found at composition time. One private instance fills
' its import in its constructor through the helper, and the shared methods list those providers or
' pick one by key to look up nearby places.
Imports System.ComponentModel.Composition
Imports DrataVia.Library

Namespace Extentions
''' <summary>
''' Provider used to access map providers imported at runtime
''' </summary>
Public NotInheritable Class MobileMapProvider
    ' static instance - singleton
    Private Shared Property Current As New MobileMapProvider

    <ImportMany()>
    Private Property AllMapProviders As IEnumerable(Of Objects.MobileMapProvider)

    Private Sub New()
        MEFHelper.ComposeParts(Me)
    End Sub

    Public Shared Function ListProviders() As IEnumerable(Of KeyValuePair(Of String, String))
        Dim providers As IEnumerable(Of Objects.MobileMapProvider) = Current.AllMapProviders
        ' An unfilled import is treated as empty, so the result is then an empty list rather than
        ' Nothing.
        If providers Is Nothing Then providers = New Objects.MobileMapProvider() {}
        Return providers _
               .Select(Function(item) New KeyValuePair(Of String, String)(item.Key, item.Name)) _
               .ToArray
    End Function

    Private Shared Function GetProvider(ByVal key As String) As Objects.MobileMapProvider
        Return ( _
             From item In If(Current.AllMapProviders, New Objects.MobileMapProvider() {})
             Where item.Key.Equals(key, StringComparison.OrdinalIgnoreCase)
        ).Select(
           Function(item) item
        ).FirstOrDefault
    End Function

    Public Shared Function ListPlaces(ByVal key As String, ByVal latitude#, ByVal longitude#) As IEnumerable(Of Objects.MobileMapProvider.MobilePlace)
        Dim provider As Objects.MobileMapProvider = MobileMapProvider.GetProvider(key)
        ' Both bounds are inclusive, so latitude 91 or longitude -181 gives Nothing. NaN also
        ' gives Nothing because every comparison with it is false, and an unknown key gives
        ' Nothing too.
        If provider IsNot Nothing AndAlso latitude >= -90 AndAlso latitude <= 90 AndAlso longitude >= -180 AndAlso longitude <= 180 Then
            Return provider.ListPlaces(latitude, longitude)
        Else
            Return Nothing
        End If
    End Function

End Class
End Namespace
