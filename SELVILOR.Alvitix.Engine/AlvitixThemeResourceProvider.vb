' Supplies one embedded stylesheet and one embedded script from this assembly as theme resources.
Imports DrataVia.Providers

Class AlvitixThemeResourceProvider
    Inherits ThemeResourceProviderBase

    ''' <summary>
    ''' The admin flag is ignored, so admin and public pages get the same single stylesheet entry.
    ''' The resource name must match the embedded file's full manifest name.
    ''' </summary>
    Public Overrides Function GetStyles(admin As Boolean) As IEnumerable(Of ThemeResourceProviderBase.ResourceInfo)
        Return New ThemeResourceProviderBase.ResourceInfo() {
            New ThemeResourceProviderBase.EmbeddedResourceInfo(GetType(AlvitixThemeResourceProvider), "SELVILOR.Alvitix.Engine.alvitix.css", ThemeResourceProviderBase.ResourceInfo.ResourceFileType.CssStylesheet)
        }
    End Function

    ''' <summary>
    ''' The script entry is marked as javascript, the stylesheet entry as a stylesheet.
    ''' </summary>
    Public Overrides Function GetScripts(admin As Boolean) As IEnumerable(Of ThemeResourceProviderBase.ResourceInfo)
        Return New ThemeResourceProviderBase.ResourceInfo() {
             New ThemeResourceProviderBase.EmbeddedResourceInfo(GetType(AlvitixThemeResourceProvider), "SELVILOR.Alvitix.Engine.alvitix.js", ThemeResourceProviderBase.ResourceInfo.ResourceFileType.javascript)
         }
    End Function

End Class
