' Holds one window record for the data mapper: a URL, a description, width and height kept as
' strings, and the name, login and email of a user. Class attributes name the table, and each
' property attribute pairs it with a column. Identity rests on ContentId alone, which both Equals
' and GetHashCode use.
Option Compare Binary
Option Explicit On
Option Strict On

Imports System
Imports DrataVia.DataMapper.DMPAttributes

<DMPTableClass("ValdaRex", "WCWIN_WINDOW")> _
<Serializable()> _
Public Class Window

    Private _ContentId As Integer
    Private _Url As String
    Private _Description As String
    ''' <summary>
    ''' Width and height are strings, not numbers, so callers must parse them before doing any
    ''' arithmetic.
    ''' </summary>
    Private _Width As String
    Private _Height As String
    Private _UserName As String
    Private _UserLogin As String
    Private _UserEmail As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' ContentId is the only property marked as the id column, which is why equality and hashing
    ''' depend on it.
    ''' </summary>
    <DMPIdProperty("WIN_N_CTT_N_ID", IdColumnType.IdColumnNormal, True)> _
    Public Property ContentId() As Integer
        Get
            Return _ContentId
        End Get
        Set(ByVal value As Integer)
            _ContentId = value
        End Set
    End Property

    <DMPProperty("WIN_C_URL", 200)> _
    Public Overridable Property Url() As String
        Get
            Return _Url
        End Get
        Set(ByVal value As String)
            _Url = value
        End Set
    End Property

    <DMPProperty("WIN_C_DESCRIPTION", 80)> _
    Public Overridable Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    <DMPProperty("WIN_C_WIDTH", 5)> _
    Public Overridable Property Width() As String
        Get
            Return _Width
        End Get
        Set(ByVal value As String)
            _Width = value
        End Set
    End Property

    <DMPProperty("WIN_C_HEIGHT", 5)> _
    Public Overridable Property Height() As String
        Get
            Return _Height
        End Get
        Set(ByVal value As String)
            _Height = value
        End Set
    End Property

    <DMPProperty("WIN_C_USERNAME", 100)> _
    Public Overridable Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property

    <DMPProperty("WIN_C_USERLOGIN", 100)> _
    Public Overridable Property UserLogin() As String
        Get
            Return _UserLogin
        End Get
        Set(ByVal value As String)
            _UserLogin = value
        End Set
    End Property

    <DMPProperty("WIN_C_USEREMAIL", 100)> _
    Public Overridable Property UserEmail() As String
        Get
            Return _UserEmail
        End Get
        Set(ByVal value As String)
            _UserEmail = value
        End Set
    End Property

    ''' <summary>
    ''' Two objects are equal when the argument's runtime type is exactly Window and the ContentIds
    ''' match. Url, user and size fields are ignored, so two windows with ContentId 7 but different
    ''' URLs are equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim ReturnValue As Boolean

        ' OrElse short-circuits, so GetType is never called on Nothing, and the exact type check
        ' keeps the later CType cast from failing.
        If obj Is Nothing OrElse Not obj.GetType() Is GetType(Window) Then
            ReturnValue = False
        ElseIf Me.ContentId = CType(obj, Window).ContentId Then
            ReturnValue = True
        Else
            ReturnValue = False
        End If

        Return ReturnValue
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Returning ContentId gives equal objects equal hashes, matching Equals.
        Return ContentId
    End Function

End Class
