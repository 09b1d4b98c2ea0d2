' Picks one download hook at run time from subclasses found in this assembly's own folder. The
' nested controller is built once and composes every exported subclass into its Providers array.
' GetProvider and Current both go through that controller and return the enabled subclass with the
' highest Priority, or Nothing.
Imports System
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.IO
Imports System.Linq

<Serializable> 
<InheritedExport()> _
Public MustInherit Class FileDownloadProvider

    Private Class FileDownloadProviderController

        Private Shared ReadOnly _lock As New Object()
        Private Shared _current As FileDownloadProviderController

        <ImportMany()> Public Property Providers() As FileDownloadProvider()

        ''' <summary>
        ''' Creates the single controller lazily under the lock, so discovery runs only once;
        ''' providers placed in the folder later are not seen.
        ''' </summary>
        Public Shared Function GetCurrent() As FileDownloadProviderController
            SyncLock _lock
                If _current Is Nothing Then
                    _current = New FileDownloadProviderController()
                End If
            End SyncLock
            Return _current
        End Function

        ''' <summary>
        ''' Filters again on every read, so Enabled and Priority changes apply without recomposing.
        ''' Ties keep their array order, and no enabled provider yields Nothing.
        ''' </summary>
        Public ReadOnly Property Provider As FileDownloadProvider
            Get
                If Providers IsNot Nothing AndAlso Providers.Length > 0 Then
                    Return (From p In Providers
                            Where p.Enabled Order By p.Priority Descending
                            ).FirstOrDefault()
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Private Sub New()
            Try
                Dim path As String = System.IO.Path.GetDirectoryName(New Uri(GetType(FileDownloadProvider).Assembly.EscapedCodeBase).LocalPath)
                If Not String.IsNullOrWhiteSpace(path) AndAlso Directory.Exists(path) Then
                    Using catalog As New AggregateCatalog()
                        catalog.Catalogs.Add(DrataVia.Library.MEFHelper.BinCatalog(path))
                        Using container As New CompositionContainer(catalog)
                            container.ComposeParts(Me)
                        End Using
                    End Using
                End If
            Catch
                ' A failure during discovery leaves an empty array, so lookups return Nothing
                ' instead of throwing.
                Providers = New FileDownloadProvider() {}
            End Try
        End Sub
    End Class

    Public MustOverride Property Priority() As Integer

    Public MustOverride Function OnBeforeDownload(ByVal args As FileDownloadArgs) As Boolean

    Public MustOverride Property Enabled() As Boolean

    Protected Sub New()
    End Sub

    Public Shared Function GetProvider() As FileDownloadProvider
        Return FileDownloadProviderController.GetCurrent().Provider
    End Function

    Public Shared ReadOnly Property Current() As FileDownloadProvider
        Get
            Return GetProvider()
        End Get
    End Property
End Class
