' Describes one audit log entry as a serializable record that the DataMapper attributes bind to
' the WFADL_AUDITLOG table of the WFFramework source, one attribute per column. Each stored
' property keeps a private backing field. String getters pass the field through ReturnValue, and
' most string setters pass the incoming value through GetMaxLengthValue with the same number that
' the column attribute declares. Identity rests only on Id, which both Equals and GetHashCode
' read, so two entries with the same Id count as the same object in sets and dictionaries.
Imports System
Imports System.DateTime
Imports System.Object
Imports DrataVia.DataMapper.DMPAttributes

<Serializable, DMPTableClassAttribute("WFFramework", "WFADL_AUDITLOG")>
Public Class AuditMessage
    ''' <summary>
    ''' Identifier column ADL_N_ID; Equals and GetHashCode compare only this value, so changing it
    ''' after an instance is placed in a hashed collection leaves the instance in the wrong bucket.
    ''' </summary>
    <DMPIdPropertyAttribute("ADL_N_ID", 0, False)>
    Public Overridable Property Id() As Integer

    Private _EventCategory As String
    <DMPPropertyAttribute("ADL_C_CATEGORY", 100, Nothing, False, False)>
    Public Overridable Property EventCategory() As String
        Get
            Return _EventCategory.ReturnValue
        End Get
        Set(ByVal value As String)
            ' The 100 passed here matches the length in the column attribute above, so change both
            ' together; the same pairing holds for UserName, Url and UserAuthType.
            _EventCategory = value.GetMaxLengthValue(100)
        End Set
    End Property

    Private _EventTimeStamp As DateTime
    <DMPPropertyAttribute("ADL_D_TIMESTAMP", 0, Nothing, False, False)>
    Public Overridable Property EventTimeStamp() As DateTime
        Get
            Return _EventTimeStamp
        End Get
        Set(ByVal value As DateTime)
            _EventTimeStamp = value
        End Set
    End Property

    Private _EventMessage As String
    ''' <summary>
    ''' Declared with length 0, and its setter uses ReturnValue rather than GetMaxLengthValue, so no
    ''' length limit is passed for the message text.
    ''' </summary>
    <DMPPropertyAttribute("ADL_C_MESSAGE", 0, Nothing, False, False)>
    Public Overridable Property EventMessage() As String
        Get
            Return _EventMessage.ReturnValue
        End Get
        Set(ByVal value As String)
            _EventMessage = value.ReturnValue
        End Set
    End Property

    Private _EventType As Integer
    <DMPPropertyAttribute("ADL_N_TYPE", 0, Nothing, False, False)>
    Public Overridable Property EventType() As Integer
        Get
            Return _EventType
        End Get
        Set(ByVal value As Integer)
            _EventType = value
        End Set
    End Property

    Private _EventCode As Integer
    <DMPPropertyAttribute("ADL_N_EVENTCODE", 0, Nothing, False, False)>
    Public Overridable Property EventCode() As Integer
        Get
            Return _EventCode
        End Get
        Set(ByVal value As Integer)
            _EventCode = value
        End Set
    End Property

    Private _EventDetail As Integer
    <DMPPropertyAttribute("ADL_N_EVENTDETAIL", 0, Nothing, False, False)>
    Public Overridable Property EventDetail() As Integer
        Get
            Return _EventDetail
        End Get
        Set(ByVal value As Integer)
            _EventDetail = value
        End Set
    End Property

    Private _UserName As String
    <DMPPropertyAttribute("ADL_C_USER", 100, Nothing, False, False)>
    Public Overridable Property UserName() As String
        Get
            Return _UserName.ReturnValue
        End Get
        Set(ByVal value As String)
            _UserName = value.GetMaxLengthValue(100)
        End Set
    End Property

    Private _URL As String
    <DMPPropertyAttribute("ADL_C_URL", 200, Nothing, False, False)>
    Public Overridable Property Url() As String
        Get
            Return _URL.ReturnValue
        End Get
        Set(ByVal value As String)
            _URL = value.GetMaxLengthValue(200)
        End Set
    End Property

    Private _UserAddress As String
    <DMPPropertyAttribute("ADL_C_USERADDRESS", 20, Nothing, False, False)>
    Public Overridable Property UserAddress() As String
        Get
            Return _UserAddress.ReturnValue
        End Get
        Set(ByVal value As String)
            _UserAddress = value.GetMaxLengthValue(20)
        End Set
    End Property

    Private _AuthType As String
    <DMPPropertyAttribute("ADL_C_AUTHTYPE", 50, Nothing, False, False)>
    Public Overridable Property UserAuthType() As String
        Get
            Return _AuthType.ReturnValue
        End Get
        Set(ByVal value As String)
            _AuthType = value.GetMaxLengthValue(50)
        End Set
    End Property

    ''' <summary>
    ''' An auto-property, so unlike the other columns with a declared length, its value is stored as
    ''' given, with no backing field and no GetMaxLengthValue call.
    ''' </summary>
    <DMPPropertyAttribute("ADL_C_SERVERNAME", 200, Nothing, False, False)>
    Public Overridable Property ServerName() As String

    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        If (Id = CType(obj, AuditMessage).Id) Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return (Me.Id)
    End Function

End Class
