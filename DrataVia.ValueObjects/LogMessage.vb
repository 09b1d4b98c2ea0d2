' Holds one log entry for the WFLOG_LOGMESSAGE table: event category, time stamp, message, three
' integer event fields and details of the requesting user. Every string getter returns an empty
' string in place of Nothing. EventCategory, UserName and Url also normalize on write: they turn
' Nothing or an empty value into an empty string and cut longer text to the attribute length.
' EventMessage, UserAddress and UserAuthType store what they are given.
Imports DrataVia.Data.DAOAttributes


<Serializable(), DAOClass("WFLOG_LOGMESSAGE", "WFFramework")> _
Public Class LogMessage

    ''' <summary>
    ''' Starts at 0, so two entries that were never given an Id compare equal through Equals.
    ''' </summary>
    Private intId As Integer
    Private strEventCategory As String
    Private _EventTimeStamp As Date
    Private strEventMessage As String
    Private intEventType As Integer
    Private intEventCode As Integer
    Private intEventDetail As Integer
    Private strUserName As String
    Private strUrl As String
    Private strUserAddress As String
    Private strUserAuthType As String


    ''' <summary>
    ''' Equality is by Id alone; Nothing or a non-LogMessage argument returns False.
    ''' </summary>
    Public Overrides Function Equals(ByVal Obj As Object) As Boolean
        Dim l As LogMessage = TryCast(Obj, LogMessage)
        If l IsNot Nothing AndAlso l.Id = intId Then
            Return True
        Else
            Return False
        End If

    End Function


    <DAOProperty("LOG_N_ID", CType(0, Int16), True)> _
    Public Overridable Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal Value As Integer)
            intId = Value
        End Set
    End Property

    <DAOProperty("LOG_C_CATEGORY", CType(100, Int16))> _
    Public Overridable Property EventCategory() As String
        Get
            If strEventCategory Is Nothing Then
                Return ""
            Else
                Return strEventCategory
            End If
        End Get
        Set(ByVal Value As String)
            ' String.IsNullOrEmpty is checked first, so Nothing never reaches Length. A
            ' 130-character category keeps its first 100 characters.
            If String.IsNullOrEmpty(Value) Then
                strEventCategory = ""
            ElseIf Value.Length > 100 Then
                strEventCategory = Value.Substring(0, 100)
            Else
                strEventCategory = Value
            End If
        End Set
    End Property

    <DAOProperty("LOG_D_TIMESTAMP")> _
    Public Overridable Property EventTimeStamp() As Date
        Get
            ' Defaults to DateTime.MinValue when never assigned, and no time zone conversion is
            ' made here.
            Return _EventTimeStamp

        End Get
        Set(ByVal Value As Date)
            _EventTimeStamp = Value

        End Set
    End Property

    <DAOProperty("LOG_C_MESSAGE")> _
    Public Overridable Property EventMessage() As String
        Get
            If strEventMessage Is Nothing Then
                Return ""
            Else
                Return strEventMessage
            End If
        End Get
        Set(ByVal Value As String)
            ' No length cap applies here, matching the attribute, which gives no size for this
            ' column.
            strEventMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' EventType, EventCode and EventDetail are stored as given, with no range check, and each
    ''' starts at 0.
    ''' </summary>
    <DAOProperty("LOG_N_TYPE")> _
    Public Overridable Property EventType() As Integer
        Get
            Return intEventType

        End Get
        Set(ByVal Value As Integer)
            intEventType = Value

        End Set
    End Property

    <DAOProperty("LOG_N_EVENTCODE")> _
    Public Overridable Property EventCode() As Integer
        Get
            Return intEventCode

        End Get
        Set(ByVal Value As Integer)
            intEventCode = Value

        End Set
    End Property

    <DAOProperty("LOG_N_EVENTDETAIL")> _
    Public Overridable Property EventDetail() As Integer
        Get
            Return intEventDetail

        End Get
        Set(ByVal Value As Integer)
            intEventDetail = Value

        End Set
    End Property

    <DAOProperty("LOG_C_USER", CType(100, Int16))> _
    Public Overridable Property UserName() As String
        Get
            If strUserName Is Nothing Then
                Return ""
            Else
                Return strUserName
            End If
        End Get
        Set(ByVal Value As String)
            ' Same order as EventCategory: Nothing and an empty value both become an empty string
            ' before the 100-character cut.
            If String.IsNullOrEmpty(Value) Then
                strUserName = ""
            ElseIf Value.Length > 100 Then
                strUserName = Value.Substring(0, 100)
            Else
                strUserName = Value
            End If
        End Set
    End Property


    <DAOProperty("LOG_C_URL", CType(200, Int16))> _
    Public Overridable Property Url() As String
        Get
            If strUrl Is Nothing Then
                Return ""
            Else
                Return strUrl
            End If
        End Get
        Set(ByVal Value As String)
            ' A 250-character URL is stored as characters 0 to 199, and Nothing becomes an empty
            ' string.
            If String.IsNullOrEmpty(Value) Then
                strUrl = ""
            ElseIf Value.Length > 200 Then
                strUrl = Value.Substring(0, 200)
            Else
                strUrl = Value
            End If
        End Set
    End Property

    <DAOProperty("LOG_C_USERADDRESS", CType(20, Int16))> _
    Public Overridable Property UserAddress() As String
        Get
            If strUserAddress Is Nothing Then
                Return ""
            Else
                Return strUserAddress
            End If
        End Get
        Set(ByVal Value As String)
            ' The attribute gives 20 for this column, but the setter keeps any length, so longer
            ' values reach the data layer unchanged.
            strUserAddress = Value
        End Set
    End Property

    <DAOProperty("LOG_C_AUTHTYPE", CType(50, Int16))> _
    Public Overridable Property UserAuthType() As String
        Get
            If strUserAuthType Is Nothing Then
                Return ""
            Else
                Return strUserAuthType
            End If
        End Get
        Set(ByVal Value As String)
            ' Stored as given, with no check against the 50 in the attribute.
            strUserAuthType = Value
        End Set
    End Property
End Class
