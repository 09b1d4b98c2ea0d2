' Holds one device registration for a user: name, platform, version, kind of device, device token,
' status, and when it was registered, last used and last changed status. The two nested enums
' supply the values of DeviceType and Status. Equality and hashing go by Id.
Imports DrataVia.DataMapper.DMPAttributes
<Serializable()> _
<DMPTableClass("WFFramework", "WFUSD_USERDEVICE")> _
Public Class UserDeviceInfo
  Public Sub New()

  End Sub
  Public Enum UserDeviceType
    Phone = 0
    Tablet = 1
    Desktop = 2
  End  Enum
  ''' <summary>
  ''' Any is 0, the default of a new instance's Status, so a registration whose status was never set
  ''' reads as Any; DeviceType likewise starts as Phone.
  ''' </summary>
  Public Enum UserDeviceStatus
    [Any] = 0
    Active = 1
    ChangedUser = 2
    InvalidPushId = 3
    ' Other names callers use: a registration in use, and one switched off because the device
    ' was registered by another user.
    Enabled = Active
    ''' <summary>
    ''' Each alias shares its number with the name it equals, so Status = Enabled and Status =
    ''' Active give the same answer for a stored 1.
    ''' </summary>
    DisabledByUser = ChangedUser
  End Enum
  Private _Id As Int32
  <DMPIdProperty("USD_N_ID", 0, False)> _
  Public Overridable Property Id() As Int32
    Get
      Return _Id
    End Get
    Set(ByVal value As Int32)
      _Id = value
    End Set
  End Property
  Private _UserId As Int32
  ''' <summary>
  ''' Stores the user's number as a plain Int32 rather than through a relation attribute like
  ''' MenuItem.ParentMenu, so reading it yields only the number; the column name echoes USR_N_ID in
  ''' UserBase.
  ''' </summary>
  <DMPProperty("USD_USR_N_ID", 0, Nothing, False, False)> _
  Property UserId() As Int32
    Get
      Return _UserId
    End Get
    Set(ByVal value As Int32)
      _UserId = value
    End Set
  End Property
  Private _DeviceName As String
  <DMPProperty("USD_C_DEVICENAME", 250, Nothing, False, False)> _
  Property DeviceName() As String
    Get
      Return _DeviceName
    End Get
    Set(ByVal value As String)
      _DeviceName = value
    End Set
  End Property
  Private _DevicePlatform As String
  <DMPProperty("USD_C_DEVICEPLATFORM", 20, Nothing, False, False)> _
  Property DevicePlatform() As String
    Get
      Return _DevicePlatform
    End Get
    Set(ByVal value As String)
      _DevicePlatform = value
    End Set
  End Property
  Private _Version As String
  <DMPProperty("USD_C_VERSION", 20, Nothing, False, False)> _
  Property Version() As String
    Get
      Return _Version
    End Get
    Set(ByVal value As String)
      _Version = value
    End Set
  End Property
  Private _DeviceType As UserDeviceType
  <DMPProperty("USD_N_DEVICETYPE", 0, Nothing, False, False)> _
  Property DeviceType() As UserDeviceType
    Get
      Return _DeviceType
    End Get
    Set(ByVal value As UserDeviceType)
      _DeviceType = value
    End Set
  End Property
  Private _DeviceToken As String
  <DMPProperty("USD_C_DEVICETOKEN", 500, Nothing, False, False)> _
  Property DeviceToken() As String
    Get
      Return _DeviceToken
    End Get
    Set(ByVal value As String)
      _DeviceToken = value
    End Set
  End Property
  Private _Status As UserDeviceStatus
  <DMPProperty("USD_N_STATUS", 0, Nothing, False, False)> _
  Property Status() As UserDeviceStatus
    Get
      Return _Status
    End Get
    Set(ByVal value As UserDeviceStatus)
      _Status = value
    End Set
  End Property
  Private _RegisteredDate As Date
  ''' <summary>
  ''' RegisteredDate, LastAccess and StatusChanged hold Date.MinValue until set, since that is the
  ''' default of the Date value type.
  ''' </summary>
  <DMPProperty("USD_D_REGISTERED", 0, Nothing, False, False)> _
  Property RegisteredDate() As Date
    Get
      Return _RegisteredDate
    End Get
    Set(ByVal value As Date)
      _RegisteredDate = value
    End Set
  End Property
  Private _LastAccess As Date
  <DMPProperty("USD_D_LASTACCESS", 0, Nothing, False, False)> _
  Property LastAccess() As Date
    Get
      Return _LastAccess
    End Get
    Set(ByVal value As Date)
      _LastAccess = value
    End Set
  End Property
  Private _StatusChanged As Date
  <DMPProperty("USD_D_STATUSCHANGED", 0, Nothing, False, False)> _
  Property StatusChanged() As Date
    Get
      Return _StatusChanged
    End Get
    Set(ByVal value As Date)
      _StatusChanged = value
    End Set
  End Property


  ''' <summary>
  ''' Only Id counts, so two registrations for different devices that both still hold Id 0 compare
  ''' equal.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean

    If Me.Id = CType(obj, UserDeviceInfo).Id Then
      Return True
    Else
      Return False
    End If

  End Function
  Public Overrides Function GetHashCode() As Integer
    Return Me.Id

  End Function
End Class
