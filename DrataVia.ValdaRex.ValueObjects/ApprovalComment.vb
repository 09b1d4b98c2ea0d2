' Holds one approval comment on a page. The DMP attributes map the class to the
' WPAPC_APPROVAL_COMMENT table and each attributed property to a column, with CommentId as the id
' column. PageTitle, AreaId, AreaName and Publisher carry no column attribute. Each string
' property returns an empty string while its backing field is Nothing.
Imports DrataVia.DataMapper.DMPAttributes

<DMPTableClass("ValdaRex", "WPAPC_APPROVAL_COMMENT")> _
<Serializable()> _
Public Class ApprovalComment
    Private _comment As String
    Private _pageTitle As String
    Private _areaName As String
    Private _publisher As String

    <DMPIdProperty("APC_N_ID", 0, False)> _
    Public Overridable Property CommentId As Integer

    <DMPProperty("APC_N_PAG_N_ID", 0)> _
    Public Overridable Property PageId As Integer

    <DMPProperty("APC_D_TIMESTAMP", 0)> _
    Public Overridable Property Timestamp As Date?

    <DMPProperty("APC_N_USERID", 0)> _
    Public Overridable Property UserId As Integer

    <DMPProperty("APC_N_ACTIVE", 0)> _
    Public Overridable Property Active As Boolean

    <DMPProperty("APC_C_COMMENT", 0)> _
    Public Overridable Property Commment() As String
        Get
            ' Only the getter substitutes String.Empty; the setter stores Nothing as given, so the
            ' field itself can still be Nothing.
            Return If(_comment, String.Empty)
        End Get
        Set(value As String)
            _comment = value
        End Set
    End Property

    Public Overridable Property PageTitle() As String
        Get
            Return If(_pageTitle, String.Empty)
        End Get
        Set(value As String)
            _pageTitle = value
        End Set
    End Property

    Public Overridable Property AreaId As Integer

    Public Overridable Property AreaName() As String
        Get
            Return If(_areaName, String.Empty)
        End Get
        Set(value As String)
            _areaName = value
        End Set
    End Property

    Public Overridable Property Publisher() As String
        Get
            Return If(_publisher, String.Empty)
        End Get
        Set(value As String)
            _publisher = value
        End Set
    End Property

End Class
