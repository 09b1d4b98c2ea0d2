' Holds the extra profile data kept for a user. The DMP attributes map the class to the
' WPUCP_USER_COMPLEMENT table and each attributed property to a column, with UserId as the id
' column. The phone, address, contact and document string properties read through private fields
' and return an empty string when the field is Nothing. NickName, JobTitle and Manager are
' auto-properties that return Nothing until set. Equality and hashing go by UserId alone.
Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Gestão de informação complementar de módulos do framework.
''' </summary>
<DMPTableClass("WFFramework", "WPUCP_USER_COMPLEMENT")> _
<Serializable()> _
Public Class UserComplement
    ''' <summary>
    ''' Each field stays Nothing until its setter runs; the matching getter turns that into an empty
    ''' string without writing it back.
    ''' </summary>
    Dim strPhoneHome, strPhoneWork, strPhoneMobile As String
    Dim strContact, strAddress, strNeighborhood, strCity As String
    Dim strZip, strState, strArea, strExtention As String
    ''' <summary>
    ''' CPF and CNPJ use the same fallback; their column attributes give no second argument, unlike
    ''' the other string columns here.
    ''' </summary>
    Dim strCPF, strCNPJ As String

    ''' <summary>
    ''' UserId is both the id column and the only value Equals and GetHashCode look at.
    ''' </summary>
    <DMPIdProperty("UCP_N_USU_N_ID", 0, True)> _
    Public Overridable Property UserId As Integer

    <DMPProperty("UCP_C_PHONEHOM", 18)> _
    Public Overridable Property PhoneHome() As String
        Get
            ' Reading never returns Nothing, so callers can compare or concatenate without a null
            ' check, but an unset value and an explicit empty string look the same.
            If strPhoneHome Is Nothing Then
                Return ""
            Else
                Return strPhoneHome
            End If
        End Get
        Set(ByVal Value As String)
            ' The setter keeps the value as given, Nothing included; no trimming or checking
            ' happens here.
            strPhoneHome = Value
        End Set
    End Property

    <DMPProperty("UCP_C_PHONEWK", 18)> _
    Public Overridable Property PhoneWork() As String
        Get
            If strPhoneWork Is Nothing Then
                Return ""
            Else
                Return strPhoneWork
            End If
        End Get
        Set(ByVal Value As String)
            strPhoneWork = Value
        End Set
    End Property

    <DMPProperty("UCP_C_PHONEMOB", 18)> _
    Public Overridable Property PhoneMobile() As String
        Get
            If strPhoneMobile Is Nothing Then
                Return ""
            Else
                Return strPhoneMobile
            End If

        End Get
        Set(ByVal Value As String)
            strPhoneMobile = Value
        End Set
    End Property

    <DMPProperty("UCP_C_CONTACT", 50)>
    Public Overridable Property Contact() As String
        Get
            If strContact Is Nothing Then
                Return ""
            Else
                Return strContact
            End If
        End Get
        Set(ByVal Value As String)
            strContact = Value
        End Set
    End Property

    <DMPProperty("UCP_C_ADDRESS", 200)>
    Public Overridable Property Address() As String
        Get
            If strAddress Is Nothing Then
                Return ""
            Else
                Return strAddress
            End If
        End Get
        Set(ByVal Value As String)
            strAddress = Value
        End Set
    End Property

    <DMPProperty("UCP_C_NEIGHBORHOOD", 50)>
    Public Overridable Property Neighborhood() As String
        Get
            If strNeighborhood Is Nothing Then
                Return ""
            Else
                Return strNeighborhood
            End If
        End Get
        Set(ByVal Value As String)
            strNeighborhood = Value
        End Set
    End Property

    <DMPProperty("UCP_C_CITY", 50)>
    Public Overridable Property City() As String
        Get
            If strCity Is Nothing Then
                Return ""
            Else
                Return strCity
            End If
        End Get
        Set(ByVal Value As String)
            strCity = Value
        End Set
    End Property

    <DMPProperty("UCP_C_ZIP", 50)>
    Public Overridable Property Zip() As String
        Get
            If strZip Is Nothing Then
                Return ""
            Else
                Return strZip
            End If
        End Get
        Set(ByVal Value As String)
            strZip = Value
        End Set
    End Property

    ''' <summary>
    ''' State follows the same pattern; nothing here validates the value, so any string is kept
    ''' exactly as given.
    ''' </summary>
    <DMPProperty("UCP_C_STATE", 2)> _
    Public Overridable Property State() As String
        Get
            If strState Is Nothing Then
                Return ""
            Else
                Return strState
            End If
        End Get
        Set(ByVal Value As String)
            strState = Value
        End Set
    End Property

    <DMPProperty("UCP_C_AREA", 50)>
    Public Overridable Property Area() As String
        Get
            If strArea Is Nothing Then
                Return ""
            Else
                Return strArea
            End If
        End Get
        Set(ByVal Value As String)
            strArea = Value
        End Set
    End Property

    <DMPProperty("UCP_C_EXTENTION", 8)>
    Public Overridable Property Extention() As String
        Get
            If strExtention Is Nothing Then
                Return ""
            Else
                Return strExtention
            End If
        End Get
        Set(ByVal Value As String)
            strExtention = Value
        End Set
    End Property

    <DMPProperty("UCP_C_CPF")> _
    Public Overridable Property CPF() As String
        Get
            If strCPF Is Nothing Then
                Return ""
            Else
                Return strCPF
            End If
        End Get
        Set(ByVal Value As String)
            strCPF = Value
        End Set
    End Property

    <DMPProperty("UCP_C_CNPJ")> _
    Public Overridable Property CNPJ() As String
        Get
            If strCNPJ Is Nothing Then
                Return ""
            Else
                Return strCNPJ
            End If
        End Get
        Set(ByVal Value As String)
            strCNPJ = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the fields above, NickName, JobTitle and Manager have no empty-string fallback and
    ''' read back Nothing when unset.
    ''' </summary>
    <DMPProperty("UCP_C_NICKNAME", 200)>
    Public Overridable Property NickName As String

    <DMPProperty("UCP_C_JOBTITLE", 300)>
    Public Overridable Property JobTitle As String

    ''' <summary>
    ''' IsKeyUser is False until a value is set.
    ''' </summary>
    <DMPProperty("UCP_B_KEYUSER")>
    Public Overridable Property IsKeyUser As Boolean

    <DMPProperty("UCP_C_MANAGER", 100)>
    Public Overridable Property Manager As String

    Public Overrides Function Equals(obj As Object) As Boolean
        ' TryCast yields Nothing for a null argument or an unrelated type, which gives False. A
        ' subclass instance with the same UserId counts as equal, unlike Content.Equals, which
        ' requires the exact type.
        Dim other As UserComplement = TryCast(obj, UserComplement)
        If other IsNot Nothing AndAlso UserId = other.UserId Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returning UserId keeps hashing consistent with Equals: two instances with UserId 42 are
    ''' equal and both hash to 42.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return UserId
    End Function
End Class
