' Describes a published message as a serializable record that the DataMapper attributes bind to
' the WFMSG_MESSAGE table, with category, title, link, body, publish date and a readers string.
' String getters pass their field through ReturnValue. Setters with a length limit pass values
' through GetMaxLengthValue using the same length that their column attribute declares, while
' Message alone uses ReturnValue with a declared length of 0. Equals and GetHashCode rest only on
' Id.
Imports System
Imports System.DateTime
Imports System.Object
Imports DrataVia.DataMapper.DMPAttributes

<Serializable, DMPTableClassAttribute("WFFramework", "WFMSG_MESSAGE")>
Public Class WFMessage
    <DMPIdPropertyAttribute("MSG_N_ID", 0, False)>
    Public Overridable Property Id() As Integer

    Private _Category As String
    <DMPPropertyAttribute("MSG_C_CATEGORY", 200, Nothing, False, False)>
    Public Overridable Property Category() As String
        Get
            Return _Category.ReturnValue
        End Get
        Set(ByVal value As String)
            ' Keep the 200 in step with the attribute above; Title, Link with 300 and Readers
            ' follow the same pairing.
            _Category = value.GetMaxLengthValue(200)
        End Set
    End Property

    Private _Title As String
    <DMPPropertyAttribute("MSG_C_TITLE", 200, Nothing, False, False)>
    Public Overridable Property Title() As String
        Get
            Return _Title.ReturnValue
        End Get
        Set(ByVal value As String)
            _Title = value.GetMaxLengthValue(200)
        End Set
    End Property

    Private _Link As String
    <DMPPropertyAttribute("MSG_C_LINK", 300, Nothing, False, False)>
    Public Overridable Property Link() As String
        Get
            Return _Link.ReturnValue
        End Get
        Set(ByVal value As String)
            _Link = value.GetMaxLengthValue(300)
        End Set
    End Property

    Private _Message As String
    <DMPPropertyAttribute("MSG_C_MESSAGE", 0, Nothing, False, False)>
    Public Overridable Property Message() As String
        Get
            Return _Message.ReturnValue
        End Get
        Set(ByVal value As String)
            _Message = value.ReturnValue
        End Set
    End Property

    Private _PublishDate As DateTime
    ''' <summary>
    ''' A DateTime value type, so an unset instance holds DateTime.MinValue rather than Nothing.
    ''' </summary>
    <DMPPropertyAttribute("MSG_C_PUBDATE", 0, Nothing, False, False)>
    Public Overridable Property PublishDate() As DateTime
        Get
            Return _PublishDate
        End Get
        Set(ByVal value As DateTime)
            _PublishDate = value
        End Set
    End Property

    Private _Readers As String
    <DMPPropertyAttribute("MSG_C_READERS", 200, Nothing, False, False)>
    Public Overridable Property Readers() As String
        Get
            Return _Readers.ReturnValue
        End Get
        Set(ByVal value As String)
            _Readers = value.GetMaxLengthValue(200)
        End Set
    End Property

    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Two messages are equal exactly when their Id values match, and GetHashCode mirrors this
        ' by returning Id.
        If (Id = CType(obj, WFMessage).Id) Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return (Me.Id)
    End Function

End Class
