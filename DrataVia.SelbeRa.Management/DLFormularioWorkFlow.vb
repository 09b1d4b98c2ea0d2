' Stores, reads and deletes the form configuration attached to a workflow activity node through
' wfm_AddWFFormulario, wfm_GetWFFormulario and wfm_DelWFFormulario, with a cache in front of the
' read. GetInfo returns a cached confFormularioWorkFlow when one is stored under the key
' "wfm_GetWFFormulario|" followed by the activity id; otherwise it loads the configuration and
' saves it under that key. Add and Del remove the same key in their Finally blocks whether or not
' the procedure succeeded, so the next GetInfo for that activity reads the database again. Each
' method opens and closes its own data-access session, and errors are raised as events instead of
' being thrown.
Imports DrataVia.Providers
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Data
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.Monitoring

Public Class DLFormularioWorkFlow

    Public Function Add(ByVal confFormularioWorkFlow As confFormularioWorkFlow, ByVal UserID As Integer) As Boolean
        Dim dacAdd As New DACommand("wfm_AddWFFormulario")
        Dim da As New Data.DataAccess
        Dim strSessionId As String = da.StartSession(Constantes.GetConnectionAlias())

        dacAdd.CommandType = CommandType.StoredProcedure

        dacAdd.Parameters.Add(New DAParameter("@IN_FXW_N_NODE_ID", DATypes.Numeric))
        dacAdd.Parameters("@IN_FXW_N_NODE_ID").Value = confFormularioWorkFlow.AtividadeId

        dacAdd.Parameters.Add(New DAParameter("@IN_FXW_C_FOR_C_APELIDO", DATypes.VarChar, 100))
        dacAdd.Parameters("@IN_FXW_C_FOR_C_APELIDO").Value = confFormularioWorkFlow.Apelido

        dacAdd.Parameters.Add(New DAParameter("@IN_FXW_N_MULTIPLO", DATypes.Logical))
        dacAdd.Parameters("@IN_FXW_N_MULTIPLO").Value = confFormularioWorkFlow.Multiplo

        dacAdd.Parameters.Add(New DAParameter("@IN_FXW_C_ACESSO_ANEXO", DATypes.Text, 100))
        dacAdd.Parameters("@IN_FXW_C_ACESSO_ANEXO").Value = confFormularioWorkFlow.ListaAcessoAnexo

        ' Dados is sent as VarChar with no declared size, while DIV and DIVEdit are declared with
        ' 4000 characters and the attachment access list as Text with 100.
        dacAdd.Parameters.Add(New DAParameter("@IN_FXW_C_DADOS", DATypes.VarChar))
        dacAdd.Parameters("@IN_FXW_C_DADOS").Value = confFormularioWorkFlow.Dados

        dacAdd.Parameters.Add(New DAParameter("@IN_FXW_C_DIV", DATypes.VarChar, 4000))
        dacAdd.Parameters("@IN_FXW_C_DIV").Value = confFormularioWorkFlow.DIV

        dacAdd.Parameters.Add(New DAParameter("@IN_FXW_C_DIVEDIT", DATypes.VarChar, 4000))
        dacAdd.Parameters("@IN_FXW_C_DIVEDIT").Value = confFormularioWorkFlow.DIVEdit

        Dim booRtn As Boolean = False

        Try
            da.ExecuteNonQuery(dacAdd, strSessionId)
            booRtn = True
        Catch ex As Exception
            Events.Raise(EventTypes.ErrorEvent, dacAdd.CommandText, ex.ToString, DrataVia.Monitoring.EventCodes.wfm_FormularioWorkFlow_Add)
            Events.Raise(EventTypes.ErrorEvent, dacAdd.CommandText, "ActivityId: " & confFormularioWorkFlow.AtividadeId & " FormName: " & confFormularioWorkFlow.Apelido, DrataVia.Monitoring.EventCodes.wfm_FormularioWorkFlow_Add)
        Finally
            ' This runs even when the insert failed, so an Add call always clears the cached entry
            ' for this activity. For activity 42 the removed key is "wfm_GetWFFormulario|42". The
            ' key text must match GetInfo and Del exactly, or GetInfo would keep serving the old
            ' configuration.
            Library.CacheManagement.RemoveFromCache("wfm_GetWFFormulario|" & confFormularioWorkFlow.AtividadeId)

            da.Close(strSessionId)
            da.Dispose()
        End Try

        Events.Raise(EventTypes.Debug, dacAdd.CommandText, "Form=" & confFormularioWorkFlow.Apelido, DrataVia.Monitoring.EventCodes.wfm_FormularioWorkFlow_Add)
        Return booRtn
    End Function

    Public Function GetInfo(ByVal intAtividadeId As Integer, ByVal UserID As Integer) As confFormularioWorkFlow

        Dim confFormularioWorkFlowCached = CType(Library.CacheManagement.GetFromCache("wfm_GetWFFormulario|" & intAtividadeId), confFormularioWorkFlow)

        ' On a cache hit the stored object is returned directly and no database call is made.
        If Not confFormularioWorkFlowCached Is Nothing Then
            Return confFormularioWorkFlowCached
        End If

        Dim dacInfo As New DACommand("wfm_GetWFFormulario")
        Dim da As New Data.DataAccess
        Dim strSessionId As String = da.StartSession(Constantes.GetConnectionAlias())

        dacInfo.CommandType = CommandType.StoredProcedure
        dacInfo.Parameters.Add(New DAParameter("@IN_FXW_N_NODE_ID", DATypes.Numeric))
        dacInfo.Parameters("@IN_FXW_N_NODE_ID").Value = intAtividadeId

        Dim dtbReturn As New DataTable
        Dim confFormularioWorkFlow As New confFormularioWorkFlow

        Try

            dtbReturn = da.ExecuteDataTable(dacInfo, strSessionId)
            ' When no row matches, the object keeps its default values, AtividadeId included, and
            ' is still cached below. Later calls then get that empty configuration until Add or
            ' Del removes the key.
            If dtbReturn.Rows.Count > 0 Then
                confFormularioWorkFlow.AtividadeId = intAtividadeId

                ' Nullable text columns are mapped to an empty string instead of Nothing, so
                ' callers can use them without null checks.
                If Not IsDBNull(dtbReturn.Rows(0).Item("FXW_C_FOR_C_APELIDO")) Then
                    confFormularioWorkFlow.Apelido = CStr(dtbReturn.Rows(0).Item("FXW_C_FOR_C_APELIDO"))
                Else
                    confFormularioWorkFlow.Apelido = ""
                End If

                ' FXW_N_MULTIPLO is converted without a DBNull check. If that conversion throws,
                ' the Catch logs the error, SaveToCache is skipped, and the partly filled object
                ' is returned.
                confFormularioWorkFlow.Multiplo = Convert.ToInt16(dtbReturn.Rows(0).Item("FXW_N_MULTIPLO"))

                If Not IsDBNull(dtbReturn.Rows(0).Item("FXW_C_ACESSO_ANEXO")) Then
                    confFormularioWorkFlow.ListaAcessoAnexo = CStr(dtbReturn.Rows(0).Item("FXW_C_ACESSO_ANEXO"))
                Else
                    confFormularioWorkFlow.ListaAcessoAnexo = ""
                End If

                If Not IsDBNull(dtbReturn.Rows(0).Item("FXW_C_DADOS")) Then
                    confFormularioWorkFlow.Dados = CStr(dtbReturn.Rows(0).Item("FXW_C_DADOS"))
                Else
                    confFormularioWorkFlow.Dados = ""
                End If

                If Not IsDBNull(dtbReturn.Rows(0).Item("FXW_C_DIV")) Then
                    confFormularioWorkFlow.DIV = CStr(dtbReturn.Rows(0).Item("FXW_C_DIV"))
                Else
                    confFormularioWorkFlow.DIV = ""
                End If

                If Not IsDBNull(dtbReturn.Rows(0).Item("FXW_C_DIVEDIT")) Then
                    confFormularioWorkFlow.DIVEdit = CStr(dtbReturn.Rows(0).Item("FXW_C_DIVEDIT"))
                Else
                    confFormularioWorkFlow.DIVEdit = ""
                End If

            End If

            ' The object is saved only when no exception occurred, so a failed read is not cached
            ' and is tried again on the next call.
            Library.CacheManagement.SaveToCache("wfm_GetWFFormulario|" & intAtividadeId, confFormularioWorkFlow)

        Catch ex As Exception
            Events.Raise(EventTypes.ErrorEvent, dacInfo.CommandText, ex.ToString, DrataVia.Monitoring.EventCodes.wfm_FormularioWorkFlow_GetInfo)
            Events.Raise(EventTypes.ErrorEvent, dacInfo.CommandText, "ActivityId: " & intAtividadeId, DrataVia.Monitoring.EventCodes.wfm_FormularioWorkFlow_GetInfo)
        Finally
            da.Close(strSessionId)
            da.Dispose()
        End Try

        Return confFormularioWorkFlow

    End Function

    ''' <summary>
    ''' Deletes the activity's form configuration and returns True when the procedure ran without an
    ''' exception, False otherwise. The cache key is cleared in both cases.
    ''' </summary>
    Public Function Del(ByVal pintAtividadeId As Integer, ByVal UserID As Integer) As Boolean

        Dim dacDel As New DACommand("wfm_DelWFFormulario")
        Dim da As New Data.DataAccess
        Dim strSessionId As String = da.StartSession(Constantes.GetConnectionAlias())

        dacDel.CommandType = CommandType.StoredProcedure
        dacDel.Parameters.Add(New DAParameter("@IN_FXW_N_NODE_ID", DATypes.Numeric))
        dacDel.Parameters("@IN_FXW_N_NODE_ID").Value = pintAtividadeId

        Dim booError As Boolean

        Try
            da.ExecuteNonQuery(dacDel, strSessionId)
            booError = True
        Catch ex As Exception
            Events.Raise(EventTypes.ErrorEvent, dacDel.CommandText, ex.ToString, DrataVia.Monitoring.EventCodes.wfm_FormularioWorkFlow_Del)
            Events.Raise(EventTypes.ErrorEvent, dacDel.CommandText, "ActivityId: " & pintAtividadeId, DrataVia.Monitoring.EventCodes.wfm_FormularioWorkFlow_Del)
            booError = False
        Finally
            Library.CacheManagement.RemoveFromCache("wfm_GetWFFormulario|" & pintAtividadeId)

            da.Close(strSessionId)
            da.Dispose()
        End Try

        ' Raised after the Try regardless of outcome, so it does not confirm that the delete
        ' happened.
        Events.Raise(EventTypes.Debug, dacDel.CommandText, "AtividadeId=" & pintAtividadeId, DrataVia.Monitoring.EventCodes.wfm_FormularioWorkFlow_Del)
        Return booError
    End Function

End Class
