' Keeps a user's mobile-device records through DBContext: it lists them with filters, registers or
' refreshes a device, changes its status and deletes it. SaveMobileDevice first disables the same
' platform and token for every other user, then updates or adds the record for the given user. All
' status changes go through the private UpdateDeviceStatus, which writes only when the status
' actually differs. The public lookups take the first match from ListMobileDevices, whose results
' are sorted by DeviceName.
Imports DrataVia.Objects
Imports DrataVia.Utilities
Imports DrataVia.Utilities.Security
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Utilities.Caching
Imports System.Web
Imports System.Security.Permissions
Imports DrataVia.Utilities.Configuration
Imports System.Web.Security
Imports DrataVia.Utilities.Objects
Imports DrataVia.Utilities.Common

Public Module UserDeviceManager
    ''' <summary>
    ''' The UserId filter is always applied; the other filters are ANDed on only when supplied.
    ''' Blank strings add no filter. A status whose underlying value is zero equals Nothing and so
    ''' adds no status filter either.
    ''' </summary>
    Public Function ListMobileDevices(ByVal userId As Integer, Optional ByVal devicePlatform As String = Nothing, Optional ByVal deviceToken As String = Nothing, Optional ByVal status As UserDeviceInfo.UserDeviceStatus = Nothing) As System.Collections.Generic.IEnumerable(Of Objects.UserDeviceInfo)
        Dim filterItem = Filter.CreateFilter(Expressions.CreateFilter("UserId", Interfaces.IListFilter.CompareType.Equal, userId, True))
        If Not String.IsNullOrWhiteSpace(deviceToken) Then
            ' Token and platform use the Like comparison here, while DisableDeviceForOtherUsers
            ' matches them with Equal.
            filterItem.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DeviceToken", Interfaces.IListFilter.CompareType.Like, deviceToken, True)))
        End If
        If Not String.IsNullOrWhiteSpace(devicePlatform) Then
            filterItem.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DevicePlatform", Interfaces.IListFilter.CompareType.Like, devicePlatform, True)))
        End If
        If Not status = Nothing Then
            filterItem.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Status", Interfaces.IListFilter.CompareType.Equal, status, True)))
        End If
        Return DataMapper.DBContext.ListItems(Of Objects.UserDeviceInfo)(DataMapper.Sort.CreateSortList("DeviceName", True), filterItem)
    End Function
    Public Sub DisableDeviceForOtherUsers(ByVal userId As Integer, ByVal devicePlatform As String, ByVal deviceIdentifier As String)
        ' This matches enabled records that have this exact token and platform but belong to any
        ' user except userId.
        Dim filterItem = Filter.CreateFilter(Expressions.CreateFilter("UserId", Interfaces.IListFilter.CompareType.NotEqual, userId, True))
        filterItem.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DeviceToken", Interfaces.IListFilter.CompareType.Equal, deviceIdentifier, True)))
        filterItem.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DevicePlatform", Interfaces.IListFilter.CompareType.Equal, devicePlatform, True)))
        filterItem.AndFilter.Add(
            Filter.CreateFilter(Expressions.CreateFilter(
               "Status", Interfaces.IListFilter.CompareType.Equal, UserDeviceInfo.UserDeviceStatus.Enabled, True
                )))
        ' Order does not matter here, so no sort list is given. The Nothing check below guards
        ' against a null result.
        Dim results = DBContext.ListItems(Of UserDeviceInfo)(Nothing, filterItem)
        If Not results Is Nothing Then
            For Each i In results
                UserDeviceManager.UpdateDeviceStatus(i, UserDeviceInfo.UserDeviceStatus.DisabledByUser)
            Next
        End If
    End Sub
    Public Sub UpdateDeviceStatus(ByVal userid As Integer, ByVal devicePlatform As String, ByVal deviceToken As String, ByVal status As UserDeviceInfo.UserDeviceStatus)
        ' If deviceToken is blank, no token filter is applied, so this picks the user's first
        ' device on the platform by name. If nothing matches, the call below does nothing.
        Dim device = ListMobileDevices(userid, devicePlatform, deviceToken).FirstOrDefault
        UpdateDeviceStatus(device, status)
    End Sub
    Private Sub UpdateDeviceStatus(ByVal device As UserDeviceInfo, ByVal status As UserDeviceInfo.UserDeviceStatus)
        If Not device Is Nothing Then
            ' Skipping an unchanged status keeps the old StatusChanged time and avoids a database
            ' write.
            If Not device.Status = status Then
                device.Status = status
                device.StatusChanged = Now
                DBContext.UpdateItem(device)
            End If
        End If
    End Sub
    Public Function SaveMobileDevice(ByVal userId As Integer, ByVal deviceName As String, ByVal deviceIdentifier As String, ByVal devicePlatform As String, ByVal version As String, Optional ByVal deviceType As UserDeviceInfo.UserDeviceType = Nothing) As Integer
        ' This runs before the lookup so that, among enabled records, the token ends up enabled
        ' only for this user.
        UserDeviceManager.DisableDeviceForOtherUsers(userId, devicePlatform, deviceIdentifier)
        Dim device = UserDeviceManager.ListMobileDevices(userId, devicePlatform, deviceIdentifier).FirstOrDefault
        If Not device Is Nothing Then
            With device
                .DeviceToken = deviceIdentifier
                .DeviceName = deviceName
                .DevicePlatform = devicePlatform
                ' The type is always overwritten, so leaving deviceType out resets an existing
                ' device to the enum's default value.
                .DeviceType = deviceType
                .UserId = userId
                .Version = version
                .LastAccess = Now
                ' StatusChanged is stamped only when the device is moving back to Enabled.
                If Not device.Status = UserDeviceInfo.UserDeviceStatus.Enabled Then
                    device.Status = UserDeviceInfo.UserDeviceStatus.Enabled
                    device.StatusChanged = Now
                End If
            End With
            DBContext.UpdateItem(device)
        Else
            device = New UserDeviceInfo With {
                .DeviceToken = deviceIdentifier, .DevicePlatform = devicePlatform, .DeviceName = deviceName,
                .UserId = userId, .Status = UserDeviceInfo.UserDeviceStatus.Enabled, .Version = version,
                .LastAccess = Now, .RegisteredDate = Now, .DeviceType = deviceType, .StatusChanged = Now
            }
            DBContext.AddItem(device)
        End If
        ' Returns the Id of the record that was updated or added.
        Return device.Id
    End Function
    Public Sub RemoveDevice(ByVal userId As Integer, deviceType As String, deviceIdentifier As String)
        ' The deviceType argument is passed as the platform filter. Only the first matching record
        ' is deleted.
        Dim device = UserDeviceManager.ListMobileDevices(userId, deviceType, deviceIdentifier).FirstOrDefault
        If Not device Is Nothing Then
            DBContext.DeleteItem(device)
        End If
    End Sub
End Module
