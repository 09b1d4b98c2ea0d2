' Base type for listeners that are told after a page is published. Because the attribute is
' inherited, every subclass is exported for MEF discovery. A single shared controller, created
' lazily under a shared lock, composes all exported listeners once. OnAfterPagePublishSuccess then
' calls each listener outside that lock, with performance events logged before and after each
' call. An exception from one listener is logged, and the remaining listeners still run.
Imports System.ComponentModel.Composition
Imports System.Linq
Imports System.Threading

Imports DrataVia.Library

Imports SELVILOR.License.Constantes

Imports DrataVia.Monitoring

Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports PortalPage = DrataVia.ValdaRex.Management.PortalPage


<InheritedExport()>
Public MustInherit Class PagePublishListenerBase

    Private Shared pubLock As New Object

    ' This inner class is here to allow the update event to be raised while not holding
    ' a thread lock on pubLock. Thread is identified as potential deadlock by PVS-Studio.
    Private Class PublishListenersController

        <ImportMany()>
        Public Property PublishListeners() As PagePublishListenerBase()          'UPC listeners, typeically Caching implementation

        Private Shared Property Current As PublishListenersController

        Public Shared Function GetCurrent() As PublishListenersController
            Dim ret As PublishListenersController = Nothing

            ' Creation happens inside the lock, so concurrent first calls still share one instance
            ' and MEF composition runs only once.
            SyncLock pubLock
                ret = Current
                If ret Is Nothing Then
                    ret = New PublishListenersController()
                    Current = ret
                End If
            End SyncLock

            Return ret
        End Function

        ''' <summary>
        ''' The constructor is private, so instances come only from GetCurrent. Composition fills
        ''' PublishListeners with every imported implementation.
        ''' </summary>
        Private Sub New()
            DrataVia.Library.MEFHelper.ComposeParts(Me)
        End Sub
    End Class

    Public MustOverride Sub PagePublished(pageid As Integer)

    Protected Function GetPageUrl(pageid As Integer) As String
        Return PortalPage.GetURL(pageid)

    End Function

    Protected Function GetPagePhysicalPath(pageid As Integer) As String
        Return PortalPage.GetExportedPhysicalPath(pageid)
    End Function

    Friend Shared Sub OnAfterPagePublishSuccess(pageid As Integer)
        Dim impCtrl As PublishListenersController = PublishListenersController.GetCurrent()

        ' If there is no controller, no listener array, or an empty one, nothing is called.
        If (impCtrl IsNot Nothing AndAlso impCtrl.PublishListeners IsNot Nothing AndAlso impCtrl.PublishListeners.Any()) Then
            For Each listener As PagePublishListenerBase In impCtrl.PublishListeners
                Try
                    Dim listenerName As String = listener.GetType().FullName
                    Events.Raise(EventTypes.Information, "PagePublished Performance", $"PagePublished Start {listenerName}", EventCodes.DefaultEventId, Nothing)
                    listener.PagePublished(pageid)
                    Events.Raise(EventTypes.Information, "PagePublished Performance", $"PagePublished End {listenerName}", EventCodes.DefaultEventId, Nothing)
                Catch ex As Exception
                    Events.Raise(EventTypes.ErrorException, "Page Published Listener Error", $"OnAfterPagePublishSuccess(pageid = {pageid}) {ex.ToString()}", EventCodes.DefaultEventId, Nothing)
                End Try
            Next
        End If
    End Sub
End Class
