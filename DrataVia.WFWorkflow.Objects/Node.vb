' Describes one workflow node as a serializable object tied to the WNOD_NODE table through DMP
' attributes. It holds the node's process and activity ids, title, X and Y coordinates, flags and
' last-change data, along with collections of ports, activities and dependencies. Equality and
' hashing both go through ItemIdentifier. Two nodes therefore count as the same item when their
' Identifier strings match, or when their Ids match if Identifier is blank.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
<DMPTableClass("WFWorkflow", "WNOD_NODE")> _
Public Class Node

    <DMPIdProperty("NOD_N_ID")> _
   Public Property Id() As Integer

    <DMPProperty("NOD_PRO_N_CODIGO")> _
    Public Property ProcessId() As Integer

    <DMPProperty("NOD_ATV_N_CODIGO")> _
    Public Property ActivityId() As Integer

    <DMPProperty("NOD_C_TITLE")> _
    Public Property Title() As String

    <DMPProperty("NOD_MOD_C_ITEMID")> _
    Public Property ModuleGuid() As String

    <DMPProperty("NOD_N_X")> _
    Public Property X() As Integer

    <DMPProperty("NOD_B_HIDEGPS")> _
    Public Property HideInGPS() As Boolean

    <DMPProperty("NOD_N_Y")> _
    Public Property Y() As Integer

    <DMPProperty("NOD_C_DESCRIPTION")> _
    Public Property Description() As String

    <DMPProperty("NOD_B_CONFIGURED")> _
    Public Property IsConfigured() As Boolean

    <DMPProperty("NOD_C_IDENTIFIER")> _
    Public Property Identifier() As String

    <DMPProperty("NOD_B_MARKER")> _
    Public Property HasMarker() As Boolean

    <DMPProperty("NOD_D_CHANGE")> _
    Public Property LastChange() As DateTime?

    <DMPProperty("NOD_USR_N_ID")> _
    Public Property LastChangeUserId() As Integer?

    <DMPProperty("NOD_C_SCOPE")> _
    Public Property Scope() As String

    ''' <summary>
    ''' NodeColor, Ports, Activities and Dependencies carry no DMP attribute, unlike the properties
    ''' above.
    ''' </summary>
    Public Property NodeColor As String

    Public Property Ports As IEnumerable(Of NodePort)

    Public Property Activities As IEnumerable(Of Prazo)

    Public Property Dependencies As IEnumerable(Of NodeDependency)

    ''' <summary>
    ''' Falls back to Id, implicitly converted to text, when Identifier is Nothing, empty or
    ''' whitespace: Identifier "  " with Id 42 yields "42", so it equals a node whose Identifier is
    ''' "42".
    ''' </summary>
    Private ReadOnly Property ItemIdentifier() As String
        Get
            If Not String.IsNullOrWhiteSpace(Identifier) Then
                Return Identifier
            Else
                Return Id
            End If
        End Get
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim node As Node = TryCast(obj, Node)
        If node IsNot Nothing Then
            If ItemIdentifier = node.ItemIdentifier Then Return True
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ItemIdentifier.GetHashCode()
    End Function


End Class
