' Persistable record, tagged by the DataMapper attributes with the MWMVA_MOVEANEXO table name,
' that pairs an activity id with a destination string and an attachment identifier string.
' AtividadeId carries the id attribute and alone decides equality and hashing. Two records for the
' same activity therefore compare equal even when Destino or AnexoIdentifier differ.
Imports DrataVia.Framework
Imports DrataVia.Framework.Core
Imports DrataVia.DataMapper.DMP
Imports DrataVia.DataMapper.DMP.DMPConstants
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()>
<DMPTableClass("WFWorkflow", "MWMVA_MOVEANEXO")>
Public Class MoveAnexo
#Region "Methods"

    Public Sub New()
    End Sub

#End Region

#Region "Properties"
    Private _AtividadeId As Integer

    ''' <summary>
    ''' Key value: Equals and GetHashCode both read it. Changing it after the object is stored in a
    ''' hashed collection leaves the object unfindable there.
    ''' </summary>
    <DMPIdProperty("MVA_N_ATV_N_CODIGO", Nothing, True)>
    Public Property AtividadeId() As Integer
        Get
            Return _AtividadeId
        End Get
        Set(ByVal value As Integer)
            _AtividadeId = value
        End Set
    End Property


    Private _Destino As String

    <DMPProperty("MVA_C_DESTINO", Nothing, Nothing, False, False)>
    Public Property Destino() As String
        Get
            Return _Destino
        End Get
        Set(ByVal value As String)
            _Destino = value
        End Set
    End Property


    Private _AnexoIdentifier As String

    <DMPProperty("MVA_C_ANEXO", Nothing, Nothing, False, False)>
    Public Property AnexoIdentifier() As String
        Get
            Return _AnexoIdentifier
        End Get
        Set(ByVal value As String)
            _AnexoIdentifier = value
        End Set
    End Property

#End Region

    Public Overrides Function Equals(obj As Object) As Boolean

        If AtividadeId = CType(obj, MoveAnexo).AtividadeId Then

            Equals = True
        Else
            Equals = False

        End If

    End Function

    Public Overrides Function GetHashCode() As Integer
        GetHashCode = AtividadeId
    End Function

End Class
