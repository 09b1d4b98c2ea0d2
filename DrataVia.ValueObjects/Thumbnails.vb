' Holds a thumbnail record for WFTHB_THUMBNAILS: an Id, a URL, a file name and an optional
' expiration. The string getters return an empty string in place of Nothing, and no setter checks
' length.
Imports DrataVia.Data.DAOAttributes


<Serializable(), DAOClass("WFTHB_THUMBNAILS", "WFFramework")> _
Public Class Thumbnails

    Private intId As Integer
    Private strUrl As String
    Private strFilename As String
    Private _Expiration As Nullable(Of Date)

    <DAOProperty("THB_N_ID", CType(0, Int16), True)> _
    Public Overridable Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal Value As Integer)
            intId = Value
        End Set
    End Property

    <DAOProperty("THB_C_URL", CType(400, Int16))> _
    Public Overridable Property Url() As String
        Get
            If strUrl Is Nothing Then
                Return ""
            Else
                Return strUrl
            End If
        End Get
        Set(ByVal Value As String)
            ' The attribute gives 400, the largest length in any attribute here, yet values are
            ' stored unchanged.
            strUrl = Value
        End Set
    End Property

    <DAOProperty("THB_C_FILENAME", CType(100, Int16))> _
    Public Overridable Property Filename() As String
        Get
            If strFilename Is Nothing Then
                Return ""
            Else
                Return strFilename
            End If
        End Get
        Set(ByVal Value As String)
            strFilename = Value
        End Set
    End Property
    <DAOProperty("THB_D_EXPIRATION")> _
    Public Overridable Property Expiration() As Nullable(Of Date)
        Get
            ' Nullable, unlike FeedItem.PublishDate, so an expiration that was never set reads as
            ' Nothing, with HasValue False.
            Return _Expiration

        End Get
        Set(ByVal Value As Nullable(Of Date))
            _Expiration = Value

        End Set
    End Property
End Class
