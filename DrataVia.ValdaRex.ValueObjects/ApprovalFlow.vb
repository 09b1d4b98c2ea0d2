' Holds approval data for a page. ApprovalFlow carries a page's area, role, counter, timestamp and
' user name, plus a list of ApprovalDetails entries that is kept in a single string column through
' ApprovalInfo. ApprovalGroup holds an area's group, quantity and order. Reading ApprovalInfo
' serializes the list in binary form, and writing it rebuilds the list, so the two properties
' share one state.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library

<Serializable()> <DMPTableClass("ValdaRex", "WFAPF_APPROVAL_FLOW")> _
Public Class ApprovalFlow
    <DMPIdProperty("APF_N_PAG_N_ID", 0, True)> _
    Public Overridable Property PageId As Integer
    <DMPProperty("APF_N_ARE_N_ID")> _
   Public Overridable Property AreaId As Integer
    <DMPProperty("APF_N_ROL_N_ID")> _
   Public Overridable Property RoleId As Integer
    Private _roleName As String
    <DMPProperty("APF_C_ROLENAME", 100)> _
    Public Overridable Property RoleName As String
        Get
            ' Concatenating Nothing with String.Empty yields "" in Visual Basic, so RoleName never
            ' returns Nothing, and neither does UserName, which uses the same pattern.
            Return Me._roleName & String.Empty
        End Get

        Set(ByVal value As String)
            Me._roleName = value
        End Set
    End Property
    <DMPProperty("APF_N_COUNT")> _
   Public Overridable Property Counter As Integer
    <DMPProperty("APF_D_TIMESTAMP")> _
   Public Overridable Property TimeStamp As Nullable(Of Date)
    Private _userName As String
    <DMPProperty("APF_C_USERNAME")> _
    Public Overridable Property UserName As String
        Get
            Return Me._userName & String.Empty
        End Get
        Set(ByVal value As String)
            Me._userName = value
        End Set
    End Property
    <DMPProperty("APF_C_APPROVALINFO")> _
    Public Overridable Property ApprovalInfo As String
        Get
            ' A Nothing list reads as "" rather than as a serialized empty list.
            If Me.ApprovalDetails Is Nothing Then
                Return ""
            Else
                Return Library.Objects.ConvertObjectToString(Me.ApprovalDetails, Configuration.SettingsSerializeAs.Binary)
            End If
        End Get
        Set(ByVal value As String)
            ' The list is replaced first, so earlier entries are dropped and its type can be
            ' handed to GetObjectFromString. A Nothing or "" value compares equal to "" and leaves
            ' an empty list, so a later read of ApprovalInfo serializes that empty list instead of
            ' returning "".
            Me.ApprovalDetails = New List(Of DrataVia.ValdaRex.ValueObjects.ApprovalDetails)
            If value <> "" Then
                Me.ApprovalDetails = DirectCast(DrataVia.Library.Objects.GetObjectFromString(Me.ApprovalDetails.GetType, Configuration.SettingsSerializeAs.Binary, value), List(Of ApprovalDetails))
            End If

        End Set
    End Property
    ''' <summary>
    ''' Has no column attribute; its contents reach storage only through ApprovalInfo.
    ''' </summary>
    Public Overridable Property ApprovalDetails As List(Of ApprovalDetails)

    Public Overridable Property Page As PortalPage


    ''' <summary>
    ''' Equality rests on PageId and an exact runtime type match, so two flows for page 42 with
    ''' different roles are equal, while an argument of a derived type never is.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse obj.GetType IsNot GetType(ApprovalFlow) Then Return False
        If Me.PageId = DirectCast(obj, ApprovalFlow).PageId Then Return True _
                                    Else Return False
    End Function

    ''' <summary>
    ''' Returns PageId so that objects Equals treats as the same also hash the same.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.PageId
    End Function
End Class

<Serializable()> <DMPTableClass("ValdaRex", "WPAPG_APPROVAL_GROUPS")> _
Public Class ApprovalGroup

    <DMPIdProperty("APG_N_ID", 0, False)> _
    Public Overridable Property Id As Integer
    <DMPProperty("APG_N_ARE_N_ID")> _
    Public Overridable Property AreaId As Integer
    <DMPProperty("APG_N_GRP_N_ID")> _
    Public Overridable Property GroupId As Integer
    <DMPProperty("APG_N_QUANTITY")> _
    Public Overridable Property Quantity As Integer
    <DMPProperty("APG_N_ORDER")> _
    Public Overridable Property Order As Integer

    ''' <summary>
    ''' Same rule as ApprovalFlow.Equals, keyed on Id, which GetHashCode also returns.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing OrElse obj.GetType IsNot GetType(ApprovalGroup) Then Return False
        If Me.Id = DirectCast(obj, ApprovalGroup).Id Then Return True _
                                    Else Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function
End Class

''' <summary>
''' One approval by one user. Instances live in ApprovalFlow.ApprovalDetails and are turned to and
''' from a binary string there.
''' </summary>
<Serializable()> _
Public Class ApprovalDetails

    Private _UserId As Integer
    Private _UserName As String
    Private _ApprovalDate As Date

    Public Property UserId() As Integer
        Get
            Return _UserId
        End Get
        Set(ByVal value As Integer)
            _UserId = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            If _UserName Is Nothing Then
                Return ""
            Else
                Return _UserName
            End If
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property

    Public Property ApprovalDate() As Date
        Get
            Return _ApprovalDate
        End Get
        Set(ByVal AppDate As Date)
            _ApprovalDate = AppDate
        End Set
    End Property

    ''' <summary>
    ''' This is the only constructor, so each instance needs a user name and id. ApprovalDate is
    ''' stamped with the local time from Now and can be overwritten afterwards.
    ''' </summary>
    Public Sub New(ByVal UserName As String, ByVal UserId As Integer)
        _UserId = UserId
        _UserName = UserName
        _ApprovalDate = Now()
    End Sub
End Class
