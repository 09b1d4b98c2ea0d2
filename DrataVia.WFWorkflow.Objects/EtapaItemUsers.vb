' Maps a step-item row to an object whose Users collection is attached through a one-to-many
' relation on the ETE_N_ETI_N_CODIGO column and left out of Newtonsoft JSON output. ToEtapaItem
' turns it into a plain EtapaItem. Equals and GetHashCode use only the inherited Id, so from this
' side an EtapaItem and an EtapaItemUsers with the same Id compare equal.
Imports Newtonsoft.Json
Imports DrataVia.DataMapper.DMPAttributes

<Serializable>
<DMPTableClass("WFWorkflow", "WETI_ETAPA_ITEM")>
Public Class EtapaItemUsers
    Inherits EtapaItemBase

#Region "Propriedades"
    Private _Users As IList(Of EtapaItemEditors)

#End Region

    <DMPOneToMany(GetType(EtapaItemEditors), "ETE_N_ETI_N_CODIGO", DMPCascade.None, False, True)>
    <JsonIgnore()>
    Public Overrides Property Users() As IList(Of EtapaItemEditors)
        Get
            Return _Users
        End Get
        Set(ByVal value As IList(Of EtapaItemEditors))
            _Users = value
        End Set
    End Property


    ''' <summary>
    ''' Equal only to an EtapaItem or EtapaItemUsers with the same Id; Nothing or any other type gives False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj IsNot Nothing AndAlso TypeOf (obj) Is EtapaItem Then
            Return DirectCast(obj, EtapaItem).Id = Id
        End If
        If obj IsNot Nothing AndAlso TypeOf (obj) Is EtapaItemUsers Then
            Return DirectCast(obj, EtapaItemUsers).Id = Id
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns Id unchanged, so objects that Equals treats as equal always share a hash code.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

    Public Function ToEtapaItem() As EtapaItem
        ' Copies the inherited values onto a new EtapaItem. Users is an IList, so it is assigned
        ' by reference, and the new object and this one point to the same list instance.
        Return New EtapaItem() With {.Id = Id, .ItemProcessoId = ItemProcessoId, .StepId = StepId, .AttachedUserId = AttachedUserId, .Assignees = Assignees, .Gestores = Gestores,
             .Creator = Creator, .UserPriority = UserPriority, .Enabled = Enabled, .DataInicio = DataInicio, .Deadline = Deadline, .RequestSequenceId = RequestSequenceId,
             .ApelidoEtapa = ApelidoEtapa, .Metadados = Metadados, .Users = Users, .EtapaSla = EtapaSla, .UsersArray = UsersArray, .SlaInfo = SlaInfo}
    End Function
End Class
