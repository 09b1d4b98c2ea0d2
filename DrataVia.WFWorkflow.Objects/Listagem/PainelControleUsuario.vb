' Panel row for one user within a process and step, with item and pendency counts, bound to the
' PainelControleUsuario entry of WFWorkflow with ItemKey as the id. IsAttachedUser is computed
' from two mapped fields rather than stored. Equality and hashing depend on ItemKey only.
Imports DrataVia.DataMapper.DMPAttributes

Namespace Listagem

<Serializable()>
<DMPTableClass("WFWorkflow", "PainelControleUsuario")>
Public Class PainelControleUsuario

    <DMPIdProperty("ITEMKEY", 0, False)> _
    Public Property ItemKey() As String

    <DMPProperty("USERID", 0, Nothing, False, False)> _
    Public Property UserId() As Integer

    <DMPProperty("USERNAME", 0, Nothing, False, False)> _
    Public Property UserName() As String

    <DMPProperty("USERAVATAR", 0, Nothing, False, False)> _
    Public Property UserAvatar() As String

    <DMPProperty("PROCESSID", 0, Nothing, False, False)> _
    Public Property ProcessId() As Integer

    <DMPProperty("STEPID", 0, Nothing, False, False)> _
    Public Property StepId() As Integer

    <DMPProperty("ATTACHEDUSERID", 0, Nothing, False, False)> _
    Public Property AttachedUser() As Integer

    <DMPProperty("ITEMCOUNT", 0, Nothing, False, False)> _
    Public Property ItemsCount() As Integer

    <DMPProperty("PENDENCYCOUNT", 0, Nothing, False, False)> _
    Public Property PendenciesCount() As Integer

    ''' <summary>
    ''' True when the ATTACHEDUSERID value equals USERID. For example, UserId 7 with AttachedUser 7
    ''' gives True, while AttachedUser 0 gives False. It has no DMPProperty attribute, unlike the
    ''' two fields it reads.
    ''' </summary>
    Public ReadOnly Property IsAttachedUser() As Boolean
        Get
            Return Me.AttachedUser = Me.UserId
        End Get
    End Property

    ''' <summary>
    ''' Equal when ItemKey matches, even if UserId, StepId or counts differ.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Me.ItemKey = DirectCast(obj, PainelControleUsuario).ItemKey
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.ItemKey.GetHashCode
    End Function

End Class
End Namespace
