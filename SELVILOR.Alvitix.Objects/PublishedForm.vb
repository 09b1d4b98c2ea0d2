' Maps a published form record to the NPFM_PUBLISHEDFORM table, pairing each property's backing
' field with a column through the data mapper attributes. FormId is a plain integer column, and no
' reference to a Form object is kept or checked here. As with Form, Equals and GetHashCode use Id
' alone.
Imports DrataVia.DataMapper

<Serializable()>
<DMPAttributes.DMPTableClass("AlvitixMobile", "NPFM_PUBLISHEDFORM")>
Partial Public Class PublishedForm

    ''' <summary>
    ''' Unlike Form's constructor, this one sets nothing. Every property starts at its type's
    ''' default: 0 for integers and Nothing for strings and dates.
    ''' </summary>
    Public Sub New()

    End Sub

    Private _Id As Integer
    <DMPAttributes.DMPIdProperty("PFM_N_ID", 0, False)>
    Public Overridable Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Private _FormId As Integer
    <DMPAttributes.DMPProperty("PFM_FOR_N_ID", 0)>
    Public Overridable Property FormId() As Integer
        Get
            Return _FormId
        End Get
        Set(ByVal value As Integer)
            _FormId = value
        End Set
    End Property

    Private _Configuration As String
    ''' <summary>
    ''' Kept as a single string column; this class does not parse it.
    ''' </summary>
    <DMPAttributes.DMPProperty("PFM_C_CONFIGURATION", 0)>
    Public Overridable Property Configuration() As String
        Get
            Return _Configuration
        End Get
        Set(ByVal value As String)
            _Configuration = value
        End Set
    End Property

    Private _Source As String
    <DMPAttributes.DMPProperty("PFM_C_SOURCE", 0)>
    Public Overridable Property Source() As String
        Get
            Return _Source
        End Get
        Set(ByVal value As String)
            _Source = value
        End Set
    End Property

    Private _PublishDate As Nullable(Of DateTime)
    <DMPAttributes.DMPProperty("PFM_D_PUBLISHDATE", 0)>
    Public Overridable Property PublishDate() As Nullable(Of DateTime)
        Get
            Return _PublishDate
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            _PublishDate = value
        End Set
    End Property

    Private _PublisherId As Integer
    <DMPAttributes.DMPProperty("PFM_N_PUBLISHER", 0)>
    Public Overridable Property PublisherId() As Integer
        Get
            Return _PublisherId
        End Get
        Set(ByVal value As Integer)
            _PublisherId = value
        End Set
    End Property

    ''' <summary>
    ''' A non-PublishedForm or Nothing argument gives False. Otherwise equality is Id alone, so two
    ''' new instances whose Id is still 0 compare equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim obForm As PublishedForm = TryCast(obj, PublishedForm)
        Dim result As Boolean

        If obForm Is Nothing Then
            result = False
        ElseIf (Me.Id = obForm.Id) Then
            result = True
        Else
            result = False
        End If
        Return result
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

End Class
