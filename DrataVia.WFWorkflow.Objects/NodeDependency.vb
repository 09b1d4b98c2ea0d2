' Records a dependency between two workflow nodes, with a node id, an id and a position for each
' side, mapped to WNDE_NODE_DEPENDENCY; equality and hashing rely on Id alone.
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
<DMPTableClass("WFWorkflow", "WNDE_NODE_DEPENDENCY")> _
Public Class NodeDependency

    <DMPIdProperty("WNDE_N_ID")> _
    Public Property Id() As Integer

    <DMPProperty("WNDE_N_DEPENDENT_NODE_ID")> _
    Public Property DependentNodeId() As Integer

    <DMPProperty("WNDE_N_DEPENDENT_ID")> _
    Public Property DependentId() As Integer

    <DMPProperty("WNDE_N_DEPENDENCY_NODE_ID")> _
    Public Property DependencyNodeId() As Integer

    <DMPProperty("WNDE_N_DEPENDENCY_ID")> _
    Public Property DependencyId() As Integer

    <DMPProperty("WNDE_N_DEPENDENT_POSITION")> _
    Public Property DependentPosition() As Integer

    <DMPProperty("WNDE_N_DEPENDENCY_POSITION")> _
    Public Property DependencyPosition() As Integer

    Public Overrides Function Equals(obj As Object) As Boolean
        ' An exact type test rather than TryCast, so an instance of a derived class never equals a
        ' NodeDependency, and Nothing returns False.
        If obj Is Nothing OrElse Not obj.GetType() Is GetType(NodeDependency) Then Return False
        If Id = DirectCast(obj, NodeDependency).Id Then Return True
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Id itself is the hash, which matches Equals comparing only Id.
        Return Id
    End Function

End Class
