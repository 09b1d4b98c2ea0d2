' Represents content placed on a page, named against WPPCT_PUBLISHED_CONTENT. It holds the content
' and page ids, the content text, its area and parent area, an order, readers, a start and end
' date, metadata values and an index string. ContentInfo links the matching Content object through
' a one-to-one attribute, and both equality and hashing use ContentId.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> <DMPTableClass("ValdaRex", "WPPCT_PUBLISHED_CONTENT")> _
Public Class PublishedContent

    ''' <summary>
    ''' ContentId feeds both Equals and GetHashCode, so changing it while the object sits in a
    ''' hashed collection leaves it under its old hash.
    ''' </summary>
    <DMPIdProperty("PCT_N_CTT_N_ID", 0, True)> _
    Public Overridable Property ContentId As Integer
    <DMPProperty("PCT_N_PAG_N_ID")> _
    Public Overridable Property PageId As Integer
    Private _content As String
    Private _contentArea As String
    Private _parentArea As String

    <DMPProperty("PCT_C_CONTENT")> _
    Public Overridable Property Content As String
        Get
            ' The string getters append String.Empty, so a Nothing field comes back as "".
            Return Me._content & String.Empty
        End Get

        Set(ByVal value As String)
            Me._content = value
        End Set
    End Property

    <DMPProperty("PCT_C_PAGEAREA")> _
    Public Overridable Property ContentArea As String
        Get
            Return Me._contentArea & String.Empty
        End Get

        Set(ByVal value As String)
            Me._contentArea = value
        End Set
    End Property

    <DMPProperty("PCT_C_PARENTAREA")> _
    Public Overridable Property ParentArea As String
        Get
            Return Me._parentArea & String.Empty
        End Get

        Set(ByVal value As String)
            Me._parentArea = value
        End Set
    End Property
    <DMPProperty("PCT_N_ORDER")> _
    Public Overridable Property Order As Integer
    Private _readers As String
    <DMPProperty("PCT_C_READERS")> _
    Public Overridable Property Readers As String
        Get
            Return Me._readers & String.Empty
        End Get

        Set(ByVal value As String)
            Me._readers = value
        End Set
    End Property
    ''' <summary>
    ''' Nullable, so a missing start or end date stays Nothing rather than becoming a default Date.
    ''' </summary>
    <DMPProperty("PCT_D_STARTDATE")> _
    Public Overridable Property StartDate As Nullable(Of Date)
    <DMPProperty("PCT_D_ENDDATE")> _
    Public Overridable Property EndDate As Nullable(Of Date)
    Private _metaValues As String
    <DMPProperty("PCT_C_METAVALUES")> _
    Public Overridable Property MetaValues As String
        Get
            Return Me._metaValues & String.Empty
        End Get

        Set(ByVal value As String)
            Me._metaValues = value
        End Set
    End Property
    <DMPOneToOne(GetType(Content), DMPCascade.None, False)> _
    Public Overridable Property ContentInfo As Content
    ''' <summary>
    ''' Unlike the other strings, ContentIndex has no backing field and can return Nothing.
    ''' </summary>
    <DMPProperty("PCT_C_INDEX")> _
    Public Overridable Property ContentIndex As String

    ''' <summary>
    ''' ContentId is compared only after an exact type check, so content 7 on page 1 equals content
    ''' 7 on page 2.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse obj.[GetType]() IsNot GetType(PublishedContent) Then
            Return False
        End If

        Dim p As PublishedContent = DirectCast(obj, PublishedContent)
        If Me.ContentId = p.ContentId Then
            Return True
        Else
            Return False
        End If
    End Function


    Public Overrides Function GetHashCode() As Integer
        Return Me.ContentId
    End Function

End Class
