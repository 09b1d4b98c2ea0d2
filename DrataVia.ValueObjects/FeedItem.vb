' Carries one feed message between code and the WFMSG_MESSAGE table, each property tagged with its
' column name. The string getters turn an unset field into an empty string. The Category, Title,
' Link and Readers setters cut longer input to the length given in the attribute, so that text
' always fits that size. Id and PublishDate are plain value fields with no checks.
Imports DrataVia.Data.DAOAttributes


<Serializable(), DAOClass("WFMSG_MESSAGE", "WFFramework")> _
Public Class FeedItem


    Private intId As Integer
    Private strCategory As String
    Private strTitle As String
    Private strLink As String

    Private strMessage As String
    Private _Pubdate As Date

    Private strReaders As String


    <DAOProperty("MSG_N_ID", CType(0, Int16), True)> _
    Public Overridable Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal Value As Integer)
            intId = Value
        End Set
    End Property

    <DAOProperty("MSG_C_CATEGORY", CType(200, Int16))> _
    Public Overridable Property Category() As String
        Get
            If strCategory Is Nothing Then
                Return ""
            Else
                Return strCategory
            End If
        End Get
        Set(ByVal Value As String)
            ' Value must not be Nothing, because Length is read before any check. A 250-character
            ' category is stored as its first 200 characters.
            If Value.Length > 200 Then
                strCategory = Value.Substring(0, 200)
            Else
                strCategory = Value
            End If
        End Set
    End Property

    <DAOProperty("MSG_C_TITLE", CType(200, Int16))> _
    Public Overridable Property Title() As String
        Get
            If strTitle Is Nothing Then
                Return ""
            Else
                Return strTitle
            End If
        End Get
        Set(ByVal Value As String)
            If Value.Length > 200 Then
                strTitle = Value.Substring(0, 200)
            Else
                strTitle = Value
            End If
        End Set
    End Property

    <DAOProperty("MSG_C_LINK", CType(300, Int16))> _
    Public Overridable Property Link() As String
        Get
            If strLink Is Nothing Then
                Return ""
            Else
                Return strLink
            End If
        End Get
        Set(ByVal Value As String)
            ' Link allows 300 characters, more than the other text fields here, so a 320-character
            ' link keeps characters 0 to 299.
            If Value.Length > 300 Then
                strLink = Value.Substring(0, 300)
            Else
                strLink = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Message has no length in its attribute, and its setter stores any text unchanged, including
    ''' Nothing, which the getter then reads back as an empty string.
    ''' </summary>
    <DAOProperty("MSG_C_MESSAGE")> _
    Public Overridable Property Message() As String
        Get
            If strMessage Is Nothing Then
                Return ""
            Else
                Return strMessage
            End If
        End Get
        Set(ByVal Value As String)
            strMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds Date's default, DateTime.MinValue, until it is assigned, because a Date cannot be
    ''' Nothing.
    ''' </summary>
    <DAOProperty("MSG_C_PUBDATE")> _
    Public Overridable Property PublishDate() As Date
        Get
            Return _Pubdate
        End Get
        Set(ByVal Value As Date)
            _Pubdate = Value
        End Set
    End Property

    <DAOProperty("MSG_C_READERS", CType(200, Int16))> _
    Public Overridable Property Readers() As String
        Get
            If strReaders Is Nothing Then
                Return ""
            Else
                Return strReaders
            End If
        End Get
        Set(ByVal value As String)
            If value.Length > 200 Then
                strReaders = value.Substring(0, 200)
            Else
                strReaders = value
            End If
        End Set
    End Property

End Class
