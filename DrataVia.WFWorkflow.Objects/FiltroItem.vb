' Maps one restriction entry of a filter to table WFIT_FILTRO_ITEM, with origin portal and area
' ids and a restriction text, and links back to its owning Filtro.
Imports System.Xml.Serialization
Imports refa = DrataVia.Library
Imports Newtonsoft.Json
Imports DrataVia.Objects
Imports DrataVia.DataMapper.DMPAttributes

<Serializable>
<DMPTableClass("WFWorkflow", "WFIT_FILTRO_ITEM")>
Public Class FiltroItem
    Public Sub New()

    End Sub

    <DMPIdProperty("FIT_N_CODIGO")>
    Public Property Id As Integer

    <DMPProperty("FIT_N_POR_ORIGEM")>
    Public Property PortalId As Integer

    <DMPProperty("FIT_N_ARE_ORIGEM")>
    Public Property AreaId As Integer

    <DMPProperty("FIT_C_FILTRO", 50S)>
    Public Property Restricao As String

    ''' <summary>
    ''' Uses the same FIT_N_FIL_N_CODIGO column that Filtro.Itens joins on, so both sides of the
    ''' relation share one key.
    ''' </summary>
    <DMPManyToOne(GetType(Filtro), "FIT_N_FIL_N_CODIGO")>
    Public Property Filtro As Filtro

    ''' <summary>
    ''' Compares by Id alone; obj is cast to FiltroItem, so it must be one.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Me.Id = CType(obj, FiltroItem).Id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Id
    End Function

End Class
