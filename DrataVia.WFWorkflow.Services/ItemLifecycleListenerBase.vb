Imports System.ComponentModel.Composition
Imports DrataVia.Monitoring
Imports DrataVia.Library

''' <summary>
''' Basic class to interface item lifecycle listeners. Inheriting classes can be discovered and instantiated via MEF.
''' </summary>
''' <remarks></remarks>
<InheritedExport>
Public MustInherit Class ItemLifecycleListenerBase

    ''' <summary>
    ''' Guards the lazy creation of the shared listener controller.
    ''' </summary>
    Private Shared lifecycleLock As New Object

    ''' <summary>
    ''' Called every time one or more items are deleted
    ''' </summary>
    ''' <param name="itemWorkflowId"></param>
    ''' <param name="processIds"></param>
    ''' <remarks></remarks>
    Public MustOverride Sub ItemWorkflowDeleted(itemWorkflowId As Integer, processIds As IEnumerable(Of Integer))

    ''' <summary>
    ''' Calls the "ItemWorkflowDeleted" method of all listeners when an item is deleted
    ''' </summary>
    ''' <param name="itemWorkflowId"></param>
    ''' <param name="processIds"></param>
    ''' <remarks></remarks>
    Friend Shared Sub OnItemWorkflowDeleted(itemWorkflowId As Integer, processIds As IEnumerable(Of Integer))
        Dim lifecycleListener As ItemLifecycleListenerController = ItemLifecycleListenerController.GetCurrent()
        ' With no listeners discovered, deletion notifies nobody.
        If Not lifecycleListener Is Nothing AndAlso Not lifecycleListener.Listeners Is Nothing AndAlso lifecycleListener.Listeners.Any() Then
            For Each listener As ItemLifecycleListenerBase In lifecycleListener.Listeners
                Try
                    Dim listenerType = listener.GetType().FullName
                    Events.Raise(EventTypes.Information, "ItemWorkflowDeleted Performance", $"ItemWorkflowDeleted Start {listenerType}", EventCodes.Workflow)
                    listener.ItemWorkflowDeleted(itemWorkflowId, processIds)
                    Events.Raise(EventTypes.Information, "ItemWorkflowDeleted Performance", $"ItemWorkflowDeleted End {listenerType}", EventCodes.Workflow)
                Catch ex As Exception
                    Events.Raise(EventTypes.Warning, "ItemWorkflowDeleted Listener Error", $"OnItemWorkflowDeleted(itemId = {itemWorkflowId}) {ex.ToString()}", EventCodes.Workflow)
                End Try
            Next
        End If
    End Sub

    ' Encapsulates a few static methods used to cache and load.
    Private Class ItemLifecycleListenerController

        <ImportMany>
        Public Property Listeners As ItemLifecycleListenerBase()
        Private Shared Property Current As ItemLifecycleListenerController

        ''' <summary>
        ''' The first call composes the listeners through MEF. Later calls reuse that instance, so
        ''' the listener set is fixed for the app domain.
        ''' </summary>
        Public Shared Function GetCurrent() As ItemLifecycleListenerController
            Dim instance As ItemLifecycleListenerController = Nothing
            SyncLock (lifecycleLock)
                instance = ItemLifecycleListenerController.Current
                If instance Is Nothing Then
                    instance = New ItemLifecycleListenerController()
                    ItemLifecycleListenerController.Current = instance
                End If
            End SyncLock

            Return instance
        End Function

        Private Sub New()
            ' Discover the components
            MEFHelper.ComposeParts(Me)
        End Sub
    End Class

End Class
