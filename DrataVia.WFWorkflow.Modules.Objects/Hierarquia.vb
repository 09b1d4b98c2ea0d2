' Maps one hierarchy entry of the workflow tables: a named record tied to an activity, a role, a
' process and a Parent number, with each property paired with its column by the DMP attributes.
' Codigo is the identity, and both Equals and GetHashCode use it, so objects with equal Codigo are
' interchangeable as keys.
Imports DrataVia.DataMapper.DMPAttributes

<System.Serializable()> _
<DMPTableClass("WFWorkflow", "MWHIE_HIERARQUIA")> _
Public Class Hierarquia

    ' Declarations
    Private _Codigo As Integer
    Private _AtividadeId As Integer
    Private _Nome As String
    Private _RoleId As Integer
    Private _ProcessoId As Integer
    Private _Parent As Integer


    ' Methods
#Region " Properties "

    ''' <summary>
    ''' Codigo is the identity column and the only field that equality reads; two fresh objects both
    ''' hold 0 and so compare equal until a code is assigned.
    ''' </summary>
    <DMPIdProperty("HIE_N_CODIGO", (0), False)> _
    Public Property Codigo() As Integer
        Get
            Return CInt(Me._Codigo)
        End Get
        Set(ByVal Value As Integer)
            Me._Codigo = Value
        End Set
    End Property

    <DMPProperty("HIE_N_ATV_N_CODIGO", (0))> _
    Public Property AtividadeId() As Integer
        Get
            Return CInt(Me._AtividadeId)
        End Get
        Set(ByVal Value As Integer)
            Me._AtividadeId = Value
        End Set
    End Property

    <DMPProperty("HIE_C_NOMEHIERARQUIA", (0))> _
    Public Property Nome() As String
        Get
            Return CStr(Me._Nome)
        End Get
        Set(ByVal Value As String)
            Me._Nome = Value
        End Set
    End Property

    <DMPProperty("HIE_N_GRP_N_CODIGO", (0))> _
    Public Property RoleId() As Integer
        Get
            Return CInt(Me._RoleId)
        End Get
        Set(ByVal Value As Integer)
            Me._RoleId = Value
        End Set
    End Property

    <DMPProperty("HIE_N_PRO_N_CODIGO", (0))> _
    Public Property ProcessoId() As Integer
        Get
            Return CInt(Me._ProcessoId)
        End Get
        Set(ByVal Value As Integer)
            Me._ProcessoId = Value
        End Set
    End Property

    <DMPProperty("HIE_N_PARENT", (0))> _
    Public Property Parent() As Integer
        Get
            Return CInt(Me._Parent)
        End Get
        Set(ByVal Value As Integer)
            Me._Parent = Value
        End Set
    End Property


#End Region

#Region " Overrides "

    Public Overrides Function Equals(ByVal obj As Object) As Boolean

        ' Only Codigo is compared, so two entries with code 7 but different names, roles or
        ' parents are equal.
        If (Me.Codigo = DirectCast(obj, Hierarquia).Codigo) Then
            Return True
        End If
        Return False

    End Function 'Equals

    Public Overrides Function GetHashCode() As Integer

        Return Me.Codigo

    End Function 'GetHashCode

#End Region


End Class
