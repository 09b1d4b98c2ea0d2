' Records a page access and stores it later. AddAccessInfo fills a Tracking record with the page,
' area, portal, menu path, user, client IP and time, serializes it to XML and raises it as a
' monitoring event. TrackingProvider parses the XML in event messages back into Tracking objects
' and saves them through DataMapper.DBContext, either one at a time or a flushed batch at a time.
Imports System.Web
Imports DrataVia.ValdaRex.ValueObjects

Namespace Tools
Public Class PageMonitoring
    Public Shared Sub AddAccessInfo(ByVal PageInfo As PortalPage)
        ' Pages that are Nothing or have Id 0 are not tracked at all.
        If PageInfo IsNot Nothing AndAlso PageInfo.Id <> 0 Then
            Library.Trace.Write("ValdaRex", "Init AddAccessInfo")

            Dim PageAccess As New Tracking()
            With PageAccess
                .MenuItemId = 0
                .MenuPath = ""
                ' Both checks must pass before the menu is queried. A missing or non-integer NAVID
                ' leaves MenuItemId at 0 and MenuPath empty.
                Dim navId As Integer
                If Not String.IsNullOrEmpty(HttpContext.Current.Request("NAVID")) AndAlso Integer.TryParse(HttpContext.Current.Request("NAVID"), navId) Then
                    .MenuItemId = navId
                    Dim itemFields As New Generic.List(Of String)
                    itemFields.Add("ParentMenu.MenuAlias")
                    Dim navigation As Objects.MenuItem = Menu.Management.MenuItem.GetInfo(.MenuItemId, itemFields)
                    If navigation IsNot Nothing Then
                        If navigation.ParentMenu IsNot Nothing Then
                            ' For example, parent alias "Main" and item name "Contact" give
                            ' "Main>Contact". An item with no parent menu keeps its MenuItemId but
                            ' leaves MenuPath empty.
                            .MenuPath = navigation.ParentMenu.MenuAlias & ">" & navigation.Name
                        End If
                    End If
                End If
                .PageAlias = PageInfo.Alias
                .PageId = PageInfo.Id
                ' Area and Area.Portal are used without checks, so they must be set on any tracked
                ' page.
                .AreaName = PageInfo.Area.Name
                .AreaId = PageInfo.Area.Id
                .PortalId = PageInfo.Area.Portal.Id
                .PortalName = PageInfo.Area.Portal.Name
                .TimeStamp = Now
                ' Anonymous requests record UserId 0 and an empty Username.
                If Management.Settings.CurrentUser IsNot Nothing Then
                    .UserId = Management.Settings.CurrentUser.Id
                    .Username = Management.Settings.CurrentUser.ToString
                Else
                    .UserId = 0
                    .Username = ""
                End If
                .UserIP = HttpContext.Current.Request.UserHostAddress
            End With
            ' The XML string is the event message, so it must keep the format the provider parses
            ' it with.
            Monitoring.Events.Raise(Monitoring.EventTypes.Critical, "Access Tracking", Library.Objects.ConvertObjectToString(PageAccess, System.Configuration.SettingsSerializeAs.Xml), Monitoring.EventCodes.Tracking, PageAccess)
            Library.Trace.Write("ValdaRex", "End AddAccessInfo")
        End If
    End Sub
End Class
Public Class TrackingProvider
    Inherits System.Web.Management.BufferedWebEventProvider
    Public Overrides Sub Shutdown()
        ' Flushing here writes out buffered events before the provider shuts down.
        Me.Flush()
    End Sub

    Public Overrides Sub ProcessEvent(eventRaised As System.Web.Management.WebBaseEvent)
        ' With buffering on, the base class queues the event and later passes it to
        ' ProcessEventFlush.
        If Me.UseBuffering Then
            MyBase.ProcessEvent(eventRaised)
        Else
            ' Unlike the flush loop, this path has no Try, so a parse or save error reaches the
            ' caller.
            Dim trackingItem As Tracking = CType(Library.Objects.GetObjectFromString(GetType(Tracking), System.Configuration.SettingsSerializeAs.Xml, eventRaised.Message), Tracking)
            DataMapper.DBContext.AddItem(trackingItem, Nothing)
        End If
    End Sub

    Public Overrides Sub ProcessEventFlush(flushInfo As System.Web.Management.WebEventBufferFlushInfo)
        Dim ev As System.Web.Management.WebBaseEvent
        ' One session is opened per flush and shared by every item in the batch.
        Dim session As String = DataMapper.DBContext.CreateSession(GetType(Tracking))
        For Each ev In flushInfo.Events
            Try
                Dim trackingItem As Tracking = CType(Library.Objects.GetObjectFromString(GetType(Tracking), System.Configuration.SettingsSerializeAs.Xml, ev.Message), Tracking)
                DataMapper.DBContext.AddItem(trackingItem, session)
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "TrackingProvider", ex.ToString, Monitoring.EventCodes.Tracking, ex)
            End Try

        Next ev
        DataMapper.DBContext.DestroySession(session)
    End Sub
End Class
End Namespace
