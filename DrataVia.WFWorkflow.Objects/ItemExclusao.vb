' Maps a row of WITX_ITEM_EXCLUSAO that links a process item, step, user and subprocess by their
' numeric ids.
Imports System
Imports DrataVia.DataMapper.DMPAttributes

<DMPTableClass("WFWorkflow", "WITX_ITEM_EXCLUSAO")>
<Serializable()>
Public Class ItemExclusao


    <DMPIdProperty("ITX_N_CODIGO")>
    Public Overridable Property Id As Int32

    <DMPProperty("ITX_N_IPR_N_CODIGO")>
    Public Overridable Property ItemProcessoId As Int32

    <DMPProperty("ITX_N_ETA_N_CODIGO")>
    Public Overridable Property EtapaId As Int32

    <DMPProperty("ITX_N_USERID")>
    Public Overridable Property UserId As Int32

    <DMPProperty("ITX_ISP_N_ID")>
    Public Overridable Property SubProcessId As Int32


    ''' <summary>
    ''' Treats two instances as equal when their Ids match, regardless of the other ids. This keeps
    ''' it in step with GetHashCode, which returns Id.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        If (Id = CType(obj, ItemExclusao).Id) Then
            Equals = True
        Else
            Equals = False
        End If

    End Function

    Public Overrides Function GetHashCode() As Integer

        Return Id

    End Function

End Class
