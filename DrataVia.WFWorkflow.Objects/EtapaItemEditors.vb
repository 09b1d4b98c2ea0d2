' Persistent link between a workflow step item and a user id, mapped to table
' WETE_ETAPA_ITEM_EDITORS by the DataMapper attributes. EtapaItem is filled as a many-to-one on
' column ETE_N_ETI_N_CODIGO with no cascade, and it is left out of JSON output. Equals and
' GetHashCode take identity from that item's Id paired with UserId, not from this row's Id.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.WFWorkflow

<Serializable()> _
<DMPTableClass("WFWorkflow", "WETE_ETAPA_ITEM_EDITORS")> _
Public Class EtapaItemEditors
    Private _Id As Integer
    Private _UserId As Integer
    Private _EtapaItem As EtapaItem

    Public Sub New()
    End Sub

    <DMPIdProperty("ETE_N_CODIGO", 0)> _
    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("ETE_N_USR_N_ID", 0)> _
    Public Property UserId As Integer
        Get
            Return _UserId
        End Get
        Set(ByVal value As Integer)
            _UserId = value
        End Set
    End Property

    <DMPManyToOne(GetType(EtapaItem), "ETE_N_ETI_N_CODIGO", DMPCascade.NoCascade)> _
    <Newtonsoft.Json.JsonIgnoreAttribute()> _
    Public Property EtapaItem As Objects.EtapaItem
        Get
            Return _EtapaItem
        End Get
        Set(ByVal value As Objects.EtapaItem)
            _EtapaItem = value
        End Set
    End Property
    ''' <summary>
    ''' Two rows with the same item Id and UserId compare equal even when their own Id values
    ''' differ.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj IsNot Nothing _
        AndAlso TypeOf (obj) Is Objects.EtapaItemEditors Then
            Return (DirectCast(obj, Objects.EtapaItemEditors).EtapaItem.Id = Me.EtapaItem.Id AndAlso DirectCast(obj, Objects.EtapaItemEditors).UserId = UserId)
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' A missing item hashes as item id 0, so an editor with no item and UserId 3 hashes like
        ' Tuple.Create(0, 3).
        Dim itemId As Integer = If(_EtapaItem Is Nothing, 0, _EtapaItem.Id)
        Return Tuple.Create(itemId, UserId).GetHashCode()
    End Function

End Class
