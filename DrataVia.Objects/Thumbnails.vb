' Describes a stored thumbnail, with its URL, file name and optional expiry, as a serializable
' record that the DataMapper attributes bind to the WFTHB_THUMBNAILS table. Equality and hashing
' use only Id.
Imports System
Imports System.DateTime
Imports System.Object
Imports DrataVia.DataMapper.DMPAttributes

<Serializable, DMPTableClassAttribute("WFFramework", "WFTHB_THUMBNAILS")>
Public Class Thumbnails
    <DMPIdPropertyAttribute("THB_N_ID", 0, False)>
    Public Overridable Property Id() As Integer


    Private _Url As String
    <DMPPropertyAttribute("THB_C_URL", 400, Nothing, False, False)>
    Public Overridable Property Url() As String
        Get
            Return _Url.ReturnValue
        End Get
        Set(ByVal value As String)
            ' The column declares length 400, yet the setter applies ReturnValue rather than
            ' GetMaxLengthValue, so no length limit is passed here; Filename does the same with
            ' its 100.
            _Url = value.ReturnValue
        End Set
    End Property

    Private _Filename As String
    <DMPPropertyAttribute("THB_C_FILENAME", 100, Nothing, False, False)>
    Public Overridable Property Filename() As String
        Get
            Return _Filename.ReturnValue
        End Get
        Set(ByVal value As String)
            _Filename = value.ReturnValue
        End Set
    End Property

    Private _Expiration As Nullable(Of DateTime)
    <DMPPropertyAttribute("THB_D_EXPIRATION", 0, Nothing, False, False)>
    Public Overridable Property Expiration() As Nullable(Of DateTime)
        Get
            Return _Expiration
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _Expiration = value
        End Set
    End Property

    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        ' The type check makes any argument that is not a Thumbnails, including Nothing, compare
        ' unequal instead of failing the cast.
        If (TypeOf obj Is Thumbnails AndAlso Id = CType(obj, Thumbnails).Id) Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return (Me.Id)
    End Function

End Class
