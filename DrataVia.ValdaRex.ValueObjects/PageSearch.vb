' Maps one row of WPPSH_PAGE_SEARCH, which pairs a content id and a page id with its search text.
' ContentId serves as both the key and the basis of equality.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()>
<DMPTableClass("ValdaRex", "WPPSH_PAGE_SEARCH")>
Public Class PageSearch

#Region "Private Fields"


    Private _searchText As String

#End Region

#Region "Construnctors"

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' The third attribute argument is True here, where the other classes pass False. Equals and
    ''' GetHashCode use ContentId alone, so PageId plays no part in equality.
    ''' </summary>
    <DMPIdProperty("PSH_N_CTT_N_ID", 0, True)>
    Public Overridable Property ContentId As Integer

    <DMPProperty("PSH_N_PAG_N_ID")>
    Public Overridable Property PageId As Integer

    <DMPProperty("PSH_C_SEARCHTEXT")>
    Public Overridable Property SearchText() As String
        Get
            Return If(_searchText, String.Empty)
        End Get
        Set(ByVal Value As String)
            _searchText = Value
        End Set
    End Property

#End Region

#Region "Equality"

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not obj.GetType() Is GetType(PageSearch) Then Return False
        If ContentId = CType(obj, PageSearch).ContentId Then Return True
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.ContentId
    End Function

#End Region

End Class
