' Holds one link record as plain fields behind properties. Each stored property carries a DMP
' attribute with a column name and a DataMember name, which is mostly the backing field's name.
' The direction lives in one integer field that is exposed twice: as a raw Integer through
' DirecaoInt and as the Constantes.DirecaoLink enum through Direcao. Equality and hashing look
' only at Id.
Imports System
Imports System.Runtime.Serialization
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()> _
<DMPTableClass("WFWorkflow", "WLNK_LINK")> _
<DataContract(Name:="Atalho")> Public Class Atalho
    ''' <summary>
    ''' Shared by DirecaoInt and Direcao, so writing through either one changes what the other
    ''' returns.
    ''' </summary>
    Private _intDirecao As Integer
    Private _Id As Integer
    Private _ProcessoId As Integer
    Private _PartId As Integer
    Private _Nome As String
    Private _Cor As String
    Private _ParentId As Integer
    Private _NodeIdentifier As String

    <DMPIdProperty("LNK_N_CODIGO")> _
    <DataMember(Name:="_Id")> _
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    <DMPProperty("LNK_N_PRO_N_CODIGO")> _
    <DataMember(Name:="_ProcessoId")> _
    Public Property ProcessoId() As Integer
        Get
            Return _ProcessoId
        End Get
        Set(ByVal value As Integer)
            _ProcessoId = value
        End Set
    End Property

    <DMPProperty("LNK_N_PART_ID")> _
    <DataMember(Name:="_PartId")> _
    Public Property PartId() As Integer
        Get
            Return _PartId
        End Get
        Set(ByVal value As Integer)
            _PartId = value
        End Set
    End Property

    <DMPProperty("LNK_N_DIRECAO")> _
    <DataMember(Name:="_intDirecao")> _
    Public Property DirecaoInt() As Integer
        Get
            Return _intDirecao
        End Get
        Set(ByVal value As Integer)
            _intDirecao = value
        End Set
    End Property

    ''' <summary>
    ''' Has no DMP or DataMember attribute, so only DirecaoInt carries the value for storage and
    ''' serialization. Both directions convert through Short. With VB's default overflow checking, a
    ''' stored value above 32767 makes this getter throw.
    ''' </summary>
    Public Property Direcao() As Constantes.DirecaoLink
        Get
            Return CType(CShort(_intDirecao), Constantes.DirecaoLink)
        End Get
        Set(ByVal value As Constantes.DirecaoLink)
            _intDirecao = CShort(value)
        End Set
    End Property


    <DMPProperty("LNK_C_NOME", 30)> _
    <DataMember(Name:="_Nome")> _
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property

    <DMPProperty("LNK_C_COR", 9)> _
    <DataMember()> _
    Public Property Cor() As String
        Get
            Return _Cor
        End Get
        Set(ByVal value As String)
            _Cor = value
        End Set
    End Property

    <DMPProperty("LNK_N_PARENTID")> _
    <DataMember(Name:="_ParentId")> _
    Public Property ParentId() As Integer
        Get
            Return _ParentId
        End Get
        Set(ByVal value As Integer)
            _ParentId = value
        End Set
    End Property

    <DMPProperty("LNK_NOD_C_IDENTIFIER")> _
    <DataMember(Name:="_NodeIdentifier")> _
    Public Property NodeIdentifier() As String
        Get
            Return _NodeIdentifier
        End Get
        Set(ByVal value As String)
            _NodeIdentifier = value
        End Set
    End Property


    ''' <summary>
    ''' Leaves every field at its default: 0 for numbers and Nothing for strings.
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' The TypeOf test comes first, so Nothing and other types return False. Two unsaved links that
    ''' both still have Id 0 compare equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If TypeOf obj Is Atalho AndAlso Me.Id = CType(obj, Atalho).Id Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the Id unchanged, which keeps hashing consistent with Equals. Because Id is
    ''' settable, changing it while the object sits in a hashed collection leaves the object under
    ''' the wrong bucket.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function
End Class
