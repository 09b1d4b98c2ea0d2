' Persistable text record for an activity, tagged with the MWTXT_TEXTO table name, holding one
' free-form string in the Texto property. AtividadeId is the key and alone decides equality and
' hashing. Two records for the same activity therefore compare equal whatever their text.
Imports DrataVia.Framework
Imports DrataVia.Framework.Core
Imports DrataVia.DataMapper.DMP
Imports DrataVia.DataMapper.DMP.DMPConstants
Imports DrataVia.DataMapper.DMPAttributes

<Serializable()>
<DMPTableClass("WFWorkflow", "MWTXT_TEXTO")>
Public Class Texto
#Region "Methods"

    Public Sub New()
    End Sub

#End Region

#Region "Properties"
    Private _AtividadeId As Integer

    <DMPIdProperty("TXT_N_ATV_N_CODIGO", Nothing, True)>
    Public Property AtividadeId() As Integer
        Get
            Return _AtividadeId
        End Get
        Set(ByVal value As Integer)
            _AtividadeId = value
        End Set
    End Property


    Private _Texto As String

    <DMPProperty("TXT_C_TEXTO", Nothing, Nothing, False, False)>
    Public Property Texto() As String
        Get
            Return _Texto
        End Get
        Set(ByVal value As String)
            _Texto = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The text is ignored here, and the argument must be a Texto for the cast to succeed.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        If AtividadeId = CType(obj, Texto).AtividadeId Then

            Equals = True
        Else
            Equals = False

        End If

    End Function

    Public Overrides Function GetHashCode() As Integer
        GetHashCode = AtividadeId
    End Function

End Class
