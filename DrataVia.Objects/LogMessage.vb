' Holds one log entry: when it happened, its category, message, numeric type, code and detail, and
' who made the request, from where and on which server. DataMapper attributes pair each property
' with a column of the log table. Most string setters pass values through the DrataVia.Library
' extensions ReturnValue or GetMaxLengthValue, and their getters through ReturnValue, so what is
' read back can differ from what was assigned. Equality and hashing go by Id.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library
<Serializable()> _
<DMPTableClass("WFFramework", "WFLOG_LOGMESSAGE")> _
Public Class LogMessage
  Public Sub New()

  End Sub
  Private _Id As Int32
  <DMPIdProperty("LOG_N_ID", 0, False)> _
  Public Overridable Property Id() As Int32
    Get
      Return _Id
    End Get
    Set(ByVal value As Int32)
      _Id = value
    End Set
  End Property

  Private _EventCategory As String
  <DMPProperty("LOG_C_CATEGORY", 100, Nothing, False, False)> _
  Public Overridable Property EventCategory() As String
    Get
      Return _EventCategory.ReturnValue
    End Get
    Set(ByVal value As String)
      ' The limit passed here, 100, is the same number as the width in the attribute above; the
      ' user, URL, address and auth type setters pair their limits the same way, with 100, 200, 20
      ' and 50.
      _EventCategory = value.GetMaxLengthValue(100)
    End Set
  End Property
  Private _EventTimeStamp As Date
  <DMPProperty("LOG_D_TIMESTAMP", 0, Nothing, False, False)> _
  Public Overridable Property EventTimeStamp() As Date
    Get
      Return _EventTimeStamp
    End Get
    Set(ByVal value As Date)
      _EventTimeStamp = value
    End Set
  End Property
  Private _EventMessage As String
  ''' <summary>
  ''' The width here is 0, as on the numeric and date columns, and the setter passes the value
  ''' through ReturnValue with no length limit.
  ''' </summary>
  <DMPProperty("LOG_C_MESSAGE", 0, Nothing, False, False)> _
  Public Overridable Property EventMessage() As String
    Get
      Return _EventMessage.ReturnValue
    End Get
    Set(ByVal value As String)
      _EventMessage = value.ReturnValue
    End Set
  End Property
  Private _EventType As Int32
  <DMPProperty("LOG_N_TYPE", 0, Nothing, False, False)> _
  Public Overridable Property EventType() As Int32
    Get
      Return _EventType
    End Get
    Set(ByVal value As Int32)
      _EventType = value
    End Set
  End Property
  Private _EventCode As Int32
  <DMPProperty("LOG_N_EVENTCODE", 0, Nothing, False, False)> _
  Public Overridable Property EventCode() As Int32
    Get
      Return _EventCode
    End Get
    Set(ByVal value As Int32)
      _EventCode = value
    End Set
  End Property
  Private _EventDetail As Int32
  <DMPProperty("LOG_N_EVENTDETAIL", 0, Nothing, False, False)> _
  Public Overridable Property EventDetail() As Int32
    Get
      Return _EventDetail
    End Get
    Set(ByVal value As Int32)
      _EventDetail = value
    End Set
  End Property
  Private _UserName As String
  <DMPProperty("LOG_C_USER", 100, Nothing, False, False)> _
  Public Overridable Property UserName() As String
    Get
      Return _UserName.ReturnValue
    End Get
    Set(ByVal value As String)
      _UserName = value.GetMaxLengthValue(100)
    End Set
  End Property

  Private _URL As String
  <DMPProperty("LOG_C_URL", 200, Nothing, False, False)> _
  Public Overridable Property Url() As String
    Get
      Return _URL.ReturnValue
    End Get
    Set(ByVal value As String)
      _URL = value.GetMaxLengthValue(200)
    End Set
  End Property

  Private _UserAddress As String
  <DMPProperty("LOG_C_USERADDRESS", 20, Nothing, False, False)> _
  Public Overridable Property UserAddress() As String
    Get
      Return _UserAddress.ReturnValue
    End Get
    Set(ByVal value As String)
      _UserAddress = value.GetMaxLengthValue(20)
    End Set
  End Property
  Private _AuthType As String
  <DMPProperty("LOG_C_AUTHTYPE", 50, Nothing, False, False)> _
  Public Overridable Property UserAuthType() As String
    Get
      Return _AuthType.ReturnValue
    End Get
    Set(ByVal value As String)
      _AuthType = value.GetMaxLengthValue(50)
    End Set
  End Property
  Private _ServerName As String
  ''' <summary>
  ''' Unlike the other string properties, ServerName is stored and returned exactly as assigned,
  ''' with no ReturnValue or length call.
  ''' </summary>
  <DMPProperty("LOG_C_SERVERNAME", 200, Nothing, False, False)> _
  Public Overridable Property ServerName() As String
    Get
      Return _ServerName
    End Get
    Set(ByVal value As String)
      _ServerName = value
    End Set
  End Property

  ''' <summary>
  ''' The TypeOf check makes Nothing or any other type compare unequal instead of reaching the cast;
  ''' a match needs equal Ids, so two unsaved entries both holding Id 0 are equal.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean

    If TypeOf obj Is LogMessage AndAlso Me.Id = CType(obj, LogMessage).Id Then
      Return True
    Else
      Return False
    End If

  End Function
  ''' <summary>
  ''' Returns the Id itself, so entries that Equals treats as the same always share a hash code.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    Return Me.Id

  End Function
End Class
