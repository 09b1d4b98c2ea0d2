' Maps a row of WITA_ITEM_ACESSO that holds an access string for a step and subprocess. Identity
' is by Id alone.
Imports System
Imports DrataVia.DataMapper.DMPAttributes

<DMPTableClass("WFWorkflow", "WITA_ITEM_ACESSO")>
<Serializable()>
Public Class ItemAcesso


    <DMPIdProperty("ITA_N_CODIGO")>
    Public Overridable Property Id As Int32

    <DMPProperty("ITA_N_ETA_N_CODIGO")>
    Public Overridable Property EtapaId As Int32

    <DMPProperty("ITA_C_ACESSO")>
    Public Overridable Property Acesso As String

    <DMPProperty("ITA_ISP_N_ID")>
    Public Overridable Property SubProcessId As Int32


    ''' <summary>
    ''' Has no DMP attribute, unlike the other properties, so the attributes bind no column to this
    ''' ItemProcesso reference.
    ''' </summary>
    Public Overridable Property Item As ItemProcesso


    Public Overrides Function Equals(obj As Object) As Boolean

        If (Id = CType(obj, ItemAcesso).Id) Then
            Equals = True
        Else
            Equals = False
        End If

    End Function

    Public Overrides Function GetHashCode() As Integer

        Return Id

    End Function


End Class
