' Holds one row of WACI_ACAO_ITEM, an action recorded during a workflow, with each column bound to
' a property by a DMP attribute. Tipo and Status have no mapping attribute: they convert to and
' from the integers TipoInt and StatusInt, and only those integers are persisted. Equality and
' hashing use Id alone.
Imports DrataVia.DataMapper.DMPAttributes

''' <summary>
''' Representa as ações executadas durante o workflow.
''' </summary>
<Serializable()> _
<DMPTableClass("WFWorkflow", "WACI_ACAO_ITEM")> _
Public Class AcaoItem


    <DMPIdProperty("ACI_N_CODIGO")> _
    Public Property Id As Integer

    <DMPProperty("ACI_N_IPR_N_CODIGO")> _
    Public Property ItemProcessoId As Integer

    <DMPProperty("ACI_N_ETA_N_CODIGO")> _
    Public Property EtapaId As Integer
    <DMPProperty("ACI_N_ETI_N_CODIGO")> _
    Public Property EtapaItemId As Integer

    <DMPProperty("ACI_N_PRZ_N_ID")> _
    Public Property PrazoId As Integer

    <DMPProperty("ACI_D_EXECUCAO")> _
    Public Property Execucao As Date?

    <DMPProperty("ACI_C_PARAMETRO")> _
    Public Property Parametro As String

    <DMPProperty("ACI_N_LOOP")> _
    Public Property [Loop] As Boolean

    <DMPProperty("ACI_C_NOME")> _
    Public Property Nome As String

    <DMPProperty("ACI_N_PROCESSO")> _
    Public Property PrazoProcesso As Boolean

    <DMPProperty("ACI_B_EXECUTING")> _
    Public Property StatusInt As Integer

    <DMPProperty("ACI_N_TIPO")> _
    Public Property TipoInt As Integer

    <DMPProperty("ACI_D_LASTEXECUTION")> _
    Public Property LastExecution As Date?

    Public Property Tipo As Objects.Constantes.TipoAcao
        Get
            Return TipoInt
        End Get
        Set(value As Objects.Constantes.TipoAcao)
            TipoInt = value
        End Set
    End Property

    ''' <summary>
    ''' Setting Status writes StatusInt, and reading Status converts StatusInt back, so the two
    ''' never disagree.
    ''' </summary>
    Public Property Status As Objects.Constantes.StatusAcao
        Get
            Return StatusInt
        End Get
        Set(value As Objects.Constantes.StatusAcao)
            StatusInt = value
        End Set
    End Property

#Region "Overrides"

    Public Overrides Function Equals(obj As Object) As Boolean
        If Me.Id = DirectCast(obj, AcaoItem).Id Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Id, the same key Equals compares, so actions with equal Id hash alike; two unsaved
    ''' actions still at Id 0 collide and compare equal.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Id
    End Function

#End Region

End Class
