Imports DrataVia.Library
Imports DrataVia.Providers

''' <summary>
''' Finds the access control providers the application holds (every AccessControlProviderBase is
''' exported through MEF) and hands out the one with the highest ControlPriority.
''' </summary>
Public Module AccessControlProviders

    ''' <summary>
    ''' The provider with the highest ControlPriority. Throws when the application holds none.
    ''' </summary>
    Public Function GetProvider() As AccessControlProviderBase
        Dim provider As AccessControlProviderBase = ListProviders().FirstOrDefault()
        If provider Is Nothing Then
            Throw New Exception("Failed to load an access control provider")
        End If
        Return provider
    End Function

    ''' <summary>
    ''' The access list control of the first provider, by ControlPriority, that supplies one;
    ''' Nothing when none does.
    ''' </summary>
    Public Function GetAccessListControl() As AccessControlBase
        For Each provider As AccessControlProviderBase In ListProviders()
            Dim accessControl As AccessControlBase = provider.AccessControl
            If accessControl IsNot Nothing Then Return accessControl
        Next
        Return Nothing
    End Function

    Private Function ListProviders() As IEnumerable(Of AccessControlProviderBase)
        Dim providers As IEnumerable(Of AccessControlProviderBase) = MEFHelper.List(Of AccessControlProviderBase)(True)
        If providers Is Nothing Then Return New List(Of AccessControlProviderBase)
        Return providers.OrderByDescending(Function(p) p.ControlPriority).ToList()
    End Function

End Module
