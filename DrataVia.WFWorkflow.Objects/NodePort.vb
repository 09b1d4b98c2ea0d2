' Models a port on a node, with its node id, title, link limit, input flag and output activity,
' mapped to WNOP_NODEPORT, plus the NodeLinks that start from it. The constructor assigns a new
' GUID Identifier. As a result, equality and hashing, which use that identifier, tell apart ports
' built separately even when their Ids match.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
<DMPTableClass("WFWorkflow", "WNOP_NODEPORT")> _
Public Class NodePort

    <DMPIdProperty("NOP_N_ID")> _
    Public Property Id() As Integer

    <DMPProperty("NOP_NOD_N_ID")> _
    Public Property NodeId() As Integer

    <DMPProperty("NOP_C_TITLE", 200)> _
    Public Property Title() As String

    <DMPProperty("NOP_N_MAXLINKS")> _
    Public Property MaxLinks() As Integer

    <DMPProperty("NOP_B_INPUTPORT")> _
    Public Property IsInputPort() As Boolean

    <DMPProperty("NOP_ATS_N_CODIGO")> _
    Public Property OutputActivityId() As Integer

    <DMPProperty("NOP_C_IDENTIFIER")> _
    Public Property Identifier() As String

    ''' <summary>
    ''' Uses the same column name as NodeLink.OriginPortId, so Links holds the links whose origin is
    ''' this port, with a Delete cascade setting.
    ''' </summary>
    <DMPOneToMany(GetType(NodeLink), "NOL_ORIGIN_NOP_N_ID", DMPCascade.Delete, False, True)> _
    Public Property Links As IEnumerable(Of NodeLink)

    Sub New()
        Identifier = Guid.NewGuid().ToString()
    End Sub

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
        Dim nodePort As NodePort = TryCast(obj, NodePort)
        If nodePort IsNot Nothing Then
            If ItemIdentifier = nodePort.ItemIdentifier Then Return True
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ItemIdentifier.GetHashCode()
    End Function

End Class
