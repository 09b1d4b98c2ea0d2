' Maps a named filter of a process to table WFIL_FILTRO and owns its FiltroItem rows through the
' FIT_N_FIL_N_CODIGO foreign key, which FiltroItem.Filtro maps from the other side.
Imports System.Xml.Serialization
Imports refa = DrataVia.Library
Imports Newtonsoft.Json
Imports DrataVia.Objects
Imports DrataVia.DataMapper.DMPAttributes


<Serializable()> _
<DMPTableClass("WFWorkflow", "WFIL_FILTRO")> _
Public Class Filtro

    Public Sub New()

    End Sub

    <DMPIdProperty("FIL_N_CODIGO")>
    Public Overridable Property Id As Integer

    <DMPProperty("FIL_N_PART_ID")>
    Public Overridable Property PartId As Integer

    <DMPProperty("FIL_N_PRO_N_CODIGO")>
    Public Overridable Property ProcessoId As Integer

    <DMPProperty("FIL_C_NOME", 30S)>
    Public Overridable Property Nome As String

    ''' <summary>
    ''' Children are joined on FIT_N_FIL_N_CODIGO, and DMPCascade.SaveUpdate propagates saves and
    ''' updates of the filter to its items.
    ''' </summary>
    <DMPOneToMany(GetType(FiltroItem), "FIT_N_FIL_N_CODIGO", DMPCascade.SaveUpdate, True, True)>
    Public Overridable Property Itens As IEnumerable(Of FiltroItem)

    ''' <summary>
    ''' Equality rests only on Id; obj must be a Filtro, and two instances that both have Id 0
    ''' compare equal whatever their Nome or Itens.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Me.Id = CType(obj, Filtro).Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Returns Id so hashing agrees with Equals.
        Return Me.Id
    End Function
End Class
