' Reads and writes the rows that link a form, identified by its alias, automatic code and GUID, to
' a workflow process item and optionally to a subprocess, using the stored procedures
' frm_AddFormItemProcesso and frm_ListFormItemProcesso. Each method opens its own data-access
' session from the connection alias, builds a stored-procedure command, runs it, and closes and
' disposes the session in a Finally block, so calls share no state. Failures are not thrown to the
' caller. They are raised as error events and turned into a neutral result: False, an empty table,
' an empty string or 0. GetItemGuid and GetCodigoAutomaticoByGUID are lookups over the same list
' procedure, and each reads only the first row returned.
Imports System.Web
Imports DrataVia.Providers
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Data
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.Monitoring


Public Class DLFormularioItemProcesso

    ''' <summary>
    ''' Inserts one link row and returns True only when the procedure ran without an exception. The
    ''' alias is declared as VarChar 100 and the GUID as VarChar 36.
    ''' </summary>
    Public Function Add(ByVal intItemWorkflowId As Integer, ByVal intCodigoAutomatico As Integer, ByVal strApelidoForm As String, ByVal strGUID As String, Optional ByVal intUserID As Integer = -1, Optional subProcessId As Integer = 0) As Boolean

        Dim dacAdd As New DACommand("frm_AddFormItemProcesso")
        Dim da As New Data.DataAccess
        Dim strSessionId As String = da.StartSession(Constantes.GetConnectionAlias())

        dacAdd.CommandType = CommandType.StoredProcedure
        dacAdd.Parameters.Add(New DAParameter("@IN_FXI_N_ITE_N_CODIGO", DATypes.Numeric))
        dacAdd.Parameters("@IN_FXI_N_ITE_N_CODIGO").Value = intItemWorkflowId

        dacAdd.Parameters.Add(New DAParameter("@IN_FXI_N_FOR_N_CODAUTOMATICO", DATypes.Numeric))
        dacAdd.Parameters("@IN_FXI_N_FOR_N_CODAUTOMATICO").Value = intCodigoAutomatico

        dacAdd.Parameters.Add(New DAParameter("@IN_FXI_C_FOR_C_APELIDO", DATypes.VarChar, 100))
        dacAdd.Parameters("@IN_FXI_C_FOR_C_APELIDO").Value = strApelidoForm

        dacAdd.Parameters.Add(New DAParameter("@IN_FXI_C_FOR_C_GUID", DATypes.VarChar, 36))
        dacAdd.Parameters("@IN_FXI_C_FOR_C_GUID").Value = strGUID

        ' Unlike in List, the subprocess id is always sent here, so the default of 0 is passed to
        ' the procedure as the value 0 rather than left out.
        dacAdd.Parameters.Add(New DAParameter("@IN_FXI_ISP_N_ID", DATypes.Numeric))
        dacAdd.Parameters("@IN_FXI_ISP_N_ID").Value = subProcessId

        Dim booRtn As Boolean = False

        Try
            da.ExecuteNonQuery(dacAdd, strSessionId)
            booRtn = True
        Catch ex As Exception
            Events.Raise(EventTypes.ErrorEvent, dacAdd.CommandText, ex.ToString, DrataVia.Monitoring.EventCodes.wfm_FormularioItemProcesso_Add)
            Events.Raise(EventTypes.ErrorEvent, dacAdd.CommandText, "ItemWorkflowId: " & intItemWorkflowId & " FormName: " & strApelidoForm, DrataVia.Monitoring.EventCodes.wfm_FormularioItemProcesso_Add)
        Finally
            da.Close(strSessionId)
            da.Dispose()
        End Try

        ' This debug event is raised after the Try whether or not the insert succeeded, so its
        ' presence alone does not show that the row was written.
        Events.Raise(EventTypes.Debug, dacAdd.CommandText, "Form = " & strApelidoForm & _
            " | ItemProcesso = " & intItemWorkflowId.ToString & _
            " | GUID = " & strGUID, DrataVia.Monitoring.EventCodes.wfm_FormularioItemProcesso_Add)
        Return booRtn
    End Function

    Public Function List(Optional ByVal intItemWorkflowId As Integer = 0, Optional ByVal intCodigoAutomatico As Integer = 0, Optional ByVal strApelidoForm As String = "", Optional ByVal strGUID As String = "", Optional subProcessId As Integer = 0) As DataTable
        Dim dacList As New DACommand("frm_ListFormItemProcesso")
        Dim da As New Data.DataAccess
        Dim strSessionId As String = da.StartSession(Constantes.GetConnectionAlias())

        dacList.CommandType = CommandType.StoredProcedure
        If intItemWorkflowId > 0 Then
            dacList.Parameters.Add(New DAParameter("@IN_FXI_N_ITE_N_CODIGO", DATypes.Numeric))
            dacList.Parameters("@IN_FXI_N_ITE_N_CODIGO").Value = intItemWorkflowId
        End If

        If intCodigoAutomatico > 0 Then
            dacList.Parameters.Add(New DAParameter("@IN_FXI_N_FOR_N_CODAUTOMATICO", DATypes.Numeric))
            dacList.Parameters("@IN_FXI_N_FOR_N_CODAUTOMATICO").Value = intCodigoAutomatico
        End If

        If strApelidoForm <> "" Then
            dacList.Parameters.Add(New DAParameter("@IN_FXI_C_FOR_C_APELIDO", DATypes.VarChar, 100))
            dacList.Parameters("@IN_FXI_C_FOR_C_APELIDO").Value = strApelidoForm
        End If

        If strGUID <> "" Then
            dacList.Parameters.Add(New DAParameter("@IN_FXI_C_FOR_C_GUID", DATypes.VarChar, 36))
            dacList.Parameters("@IN_FXI_C_FOR_C_GUID").Value = strGUID
        End If

        If subProcessId > 0 Then
            dacList.Parameters.Add(New DAParameter("@IN_FXI_ISP_N_ID", DATypes.Numeric))
            dacList.Parameters("@IN_FXI_ISP_N_ID").Value = subProcessId
        End If

        ' If ExecuteDataTable throws, the caller gets this new table with no columns and no rows
        ' rather than Nothing, so a failure looks the same as finding no matches.
        Dim dtbReturn As New DataTable

        Try
            dtbReturn = da.ExecuteDataTable(dacList, strSessionId)
        Catch ex As Exception
            Events.Raise(EventTypes.ErrorEvent, dacList.CommandText, ex.ToString, DrataVia.Monitoring.EventCodes.wfm_FormularioItemProcesso_List)
        Finally
            da.Close(strSessionId)
            da.Dispose()
        End Try

        Events.Raise(EventTypes.Debug, dacList.CommandText, "Item de Processo: " & intItemWorkflowId.ToString & " Apelido: " & strApelidoForm & " Código Automático: " & intCodigoAutomatico.ToString, DrataVia.Monitoring.EventCodes.wfm_FormularioItemProcesso_List)
        Return dtbReturn
    End Function

    ''' <summary>
    ''' The item id, automatic code and alias are always sent, even when they are 0 or empty, so a 0
    ''' here reaches the procedure as a value instead of being dropped as in List. The subprocess id
    ''' is sent only when it is positive.
    ''' </summary>
    Public Function GetItemGuid(itemWorkflowId As Integer, codigoAutomatico As Integer, apelidoForm As String, Optional subProcessId As Integer = 0) As String
        Dim dacList As New DACommand("frm_ListFormItemProcesso")
        Dim da As New Data.DataAccess
        Dim strSessionId As String = da.StartSession(Constantes.GetConnectionAlias())


        dacList.CommandType = CommandType.StoredProcedure
        dacList.Parameters.Add(New DAParameter("@IN_FXI_N_ITE_N_CODIGO", DATypes.Numeric))
        dacList.Parameters("@IN_FXI_N_ITE_N_CODIGO").Value = itemWorkflowId
        dacList.Parameters.Add(New DAParameter("@IN_FXI_N_FOR_N_CODAUTOMATICO", DATypes.Numeric))
        dacList.Parameters("@IN_FXI_N_FOR_N_CODAUTOMATICO").Value = codigoAutomatico
        dacList.Parameters.Add(New DAParameter("@IN_FXI_C_FOR_C_APELIDO", DATypes.VarChar, 100))
        dacList.Parameters("@IN_FXI_C_FOR_C_APELIDO").Value = apelidoForm

        If subProcessId > 0 Then
            dacList.Parameters.Add(New DAParameter("@IN_FXI_ISP_N_ID", DATypes.Numeric))
            dacList.Parameters("@IN_FXI_ISP_N_ID").Value = subProcessId
        End If

        Dim dtbReturn As New DataTable

        Try
            dtbReturn = da.ExecuteDataTable(dacList, strSessionId)

            ' Nothing and an empty table both give String.Empty. A Return inside the Try still
            ' runs the Finally, so the session is closed on these paths too.
            If dtbReturn Is Nothing Then
                Return String.Empty
            ElseIf dtbReturn.Rows.Count = 0 Then
                Return String.Empty
            End If

            ' When several rows match, only the first one is read. A DBNull GUID makes CStr throw,
            ' and the Catch logs it, after which the final Return gives String.Empty.
            Return CStr(dtbReturn.Rows(0)("FXI_C_FOR_C_GUID"))

        Catch ex As Exception
            Events.Raise(EventTypes.ErrorEvent, dacList.CommandText, ex.ToString, DrataVia.Monitoring.EventCodes.wfm_FormularioItemProcesso_List)
        Finally
            da.Close(strSessionId)
            da.Dispose()
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the automatic code of the form with this GUID under the given item. It returns 0
    ''' when the procedure returns Nothing or no rows, or when any exception is raised, including
    ''' one caused by a DBNull or non-numeric value in the first row.
    ''' </summary>
    Public Function GetCodigoAutomaticoByGUID(itemWorkflowId As Integer, strGUID As String) As Integer
        Dim dacList As New DACommand("frm_ListFormItemProcesso")
        Dim da As New Data.DataAccess
        Dim strSessionId As String = da.StartSession(Constantes.GetConnectionAlias())

        dacList.CommandType = CommandType.StoredProcedure
        dacList.Parameters.Add(New DAParameter("@IN_FXI_N_ITE_N_CODIGO", DATypes.Numeric))
        dacList.Parameters("@IN_FXI_N_ITE_N_CODIGO").Value = itemWorkflowId
        dacList.Parameters.Add(New DAParameter("@IN_FXI_C_FOR_C_GUID", DATypes.VarChar, 36))
        dacList.Parameters("@IN_FXI_C_FOR_C_GUID").Value = strGUID

        Dim dtbReturn As New DataTable

        Try
            dtbReturn = da.ExecuteDataTable(dacList, strSessionId)

            If dtbReturn Is Nothing Then
                Return 0
            ElseIf dtbReturn.Rows.Count = 0 Then
                Return 0
            End If

            Return CInt(dtbReturn.Rows(0)("FXI_N_FOR_N_CODAUTOMATICO"))

        Catch ex As Exception
            Events.Raise(EventTypes.ErrorEvent, dacList.CommandText, ex.ToString, DrataVia.Monitoring.EventCodes.wfm_FormularioItemProcesso_List)
        Finally
            da.Close(strSessionId)
            da.Dispose()
        End Try

        Return 0
    End Function

End Class
