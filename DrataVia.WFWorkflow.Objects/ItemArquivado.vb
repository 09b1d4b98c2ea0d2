' Maps a row of WITA_ITEM_ARQUIVADO as a flat record of an item's name, status, owner, origin
' area, dates and finished flag. The access list and the processes are each held as a single
' string rather than as related objects. Equality and the hash code depend on Id only.
Imports System
Imports DrataVia.DataMapper.DMPAttributes

<DMPTableClass("WFWorkflow", "WITA_ITEM_ARQUIVADO")>
<Serializable()>
Public Class ItemArquivado


    <DMPIdProperty("ITA_N_CODIGO", 0, True)>
    Public Overridable Property Id As Int32

    <DMPProperty("ITA_C_NOME")>
    Public Overridable Property Nome As String

    <DMPProperty("ITA_C_STATUS")>
    Public Overridable Property Status As String

    <DMPProperty("ITA_D_DATAINICIO")>
    Public Overridable Property DataInicio As DateTime?

    <DMPProperty("ITA_N_USU_OWNER")>
    Public Overridable Property UsuOwner As Int32

    <DMPProperty("ITA_C_LISTAACESSO")>
    Public Overridable Property ListaAcesso As String

    <DMPProperty("ITA_N_ARE_ORIGEM")>
    Public Overridable Property AreaOrigem As Int32

    <DMPProperty("ITA_N_FINALIZADO")>
    Public Overridable Property Finalizado As Boolean

    <DMPProperty("ITA_C_PROCESSOS")>
    Public Overridable Property Processos As String

    ''' <summary>
    ''' Nullable like DataInicio, so it can hold Nothing when no end date is recorded.
    ''' </summary>
    <DMPProperty("ITA_D_DATAFIM")>
    Public Overridable Property DataFim As DateTime?


    ''' <summary>
    ''' Any two instances with the same Id are equal, whatever their names or dates.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        If (Id = CType(obj, ItemArquivado).Id) Then
            Equals = True
        Else
            Equals = False
        End If

    End Function

    Public Overrides Function GetHashCode() As Integer

        Return Id

    End Function


End Class
