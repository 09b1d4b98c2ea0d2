' Maps list-form records to stored procedures for add, delete, read, list and update. A record
' holds an id, a process id, two access-list strings and a part id. Every method builds a command,
' opens a session by the shared connection alias, executes, and logs errors rather than throwing
' them. Error events here use the command text as their source and carry only the exception, not
' the inputs. A shared helper runs caller-supplied SQL text directly and returns its rows, or
' Nothing when it fails.
Imports DrataVia.SelbeRa.Structs

Namespace DataLayer

    Public Class DALListForms
        Public Function Add(ByVal parListForms As ListFormsStruct, Optional ByVal execId As Integer = -1) As Integer

            Dim mDac As DataAccess.Controls.DACommand = New DataAccess.Controls.DACommand("wfc_AddListForms")
            mDac.CommandType = CommandType.StoredProcedure

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_LIF_N_CODIGO", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@IN_LIF_N_CODIGO").Value = parListForms.Id

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_LIF_N_PRO_N_CODIGO", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@IN_LIF_N_PRO_N_CODIGO").Value = parListForms.ProcessoId

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_LIF_C_LISTAACESSO", DataAccess.Controls.DATypes.Db_String, 100))
            mDac.Parameters("@IN_LIF_C_LISTAACESSO").Value = parListForms.ListaAcesso

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_LIF_C_LISTAACESSOEXCLUSAO", DataAccess.Controls.DATypes.Db_String, 100))
            mDac.Parameters("@IN_LIF_C_LISTAACESSOEXCLUSAO").Value = parListForms.ListaAcessoExclusao
            ' PartId is the fifth field sent. Update sends the same five fields, and GetInfo reads
            ' the four non-key ones back as outputs, so a new field must be added in all three
            ' places.
            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_LIF_N_PART_ID", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@IN_LIF_N_PART_ID").Value = parListForms.PartId

            Dim mDA As New Data.DataAccess
            ' StartSession runs outside the Try, so a failure to open the session propagates to
            ' the caller unlogged.
            Dim mSession As String = mDA.StartSession(Constantes.GetConnectionAlias)
            Dim mRes As Integer

            Try
                mRes = Convert.ToInt32(mDA.ExecuteScalar(mDac, mSession))
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, mDac.CommandText, ex.ToString, Monitoring.EventCodes.FormToolsError)
            Finally
                mDA.Close(mSession)
                mDA.Dispose()
            End Try
            Monitoring.Events.Raise(Monitoring.EventTypes.Trace, mDac.CommandText, "OK", Monitoring.EventCodes.FormToolsError)
            Return mRes
        End Function

        ''' <summary>
        ''' True means only that the delete procedure ran without throwing. The affected-row count
        ''' is not examined, so an unknown id also returns True.
        ''' </summary>
        Public Function Del(ByVal parId As Integer, Optional ByVal execId As Integer = -1) As Boolean

            Dim mDac As DataAccess.Controls.DACommand = New DataAccess.Controls.DACommand("wfc_DelListForms")
            mDac.CommandType = CommandType.StoredProcedure
            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_LIF_N_CODIGO", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@IN_LIF_N_CODIGO").Value = parId

            Dim mRes As Boolean = False
            Dim mDA As New Data.DataAccess
            Dim mSession As String = mDA.StartSession(Constantes.GetConnectionAlias)

            Try
                mDA.ExecuteNonQuery(mDac, mSession)
                mRes = True
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, mDac.CommandText, ex.ToString, Monitoring.EventCodes.FormToolsError)
            Finally
                mDA.Close(mSession)
                mDA.Dispose()
            End Try
            Monitoring.Events.Raise(Monitoring.EventTypes.Trace, mDac.CommandText, "Id = " & parId, Monitoring.EventCodes.FormToolsError)

            Return mRes
        End Function

        ''' <summary>
        ''' Reads the four non-key fields through output parameters keyed by the id. The record is
        ''' prefilled with parId, zeros and empty strings before the Try. Any field that comes back
        ''' DBNull keeps its default, and so does every field if execution throws. For example, a
        ''' process id of 7 with a DBNull part id yields ProcessoId 7 and PartId 0.
        ''' </summary>
        Public Function GetInfo(ByVal parId As Integer) As ListFormsStruct

            Dim mDac As DataAccess.Controls.DACommand = New DataAccess.Controls.DACommand("wfc_GetListForms")
            mDac.CommandType = CommandType.StoredProcedure
            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_LIF_N_CODIGO", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@IN_LIF_N_CODIGO").Value = parId

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_LIF_N_PRO_N_CODIGO", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@OUT_LIF_N_PRO_N_CODIGO").Direction = ParameterDirection.Output

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_LIF_C_LISTAACESSO", DataAccess.Controls.DATypes.Db_String, 100))
            mDac.Parameters("@OUT_LIF_C_LISTAACESSO").Direction = ParameterDirection.Output

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_LIF_C_LISTAACESSOEXCLUSAO", DataAccess.Controls.DATypes.Db_String, 100))
            mDac.Parameters("@OUT_LIF_C_LISTAACESSOEXCLUSAO").Direction = ParameterDirection.Output
            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_LIF_N_PART_ID", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@OUT_LIF_N_PART_ID").Direction = ParameterDirection.Output

            Dim mRes As New ListFormsStruct
            Dim mDA As New Data.DataAccess
            Dim mSession As String = mDA.StartSession(Constantes.GetConnectionAlias)
            mRes.Id = parId
            mRes.ProcessoId = 0
            mRes.ListaAcesso = ""
            mRes.ListaAcessoExclusao = ""
            mRes.PartId = 0
            Try
                mDA.ExecuteNonQuery(mDac, mSession)
                ' Each output is tested on its own, so one DBNull field leaves the others'
                ' returned values intact.
                If Not IsDBNull(mDac.Parameters("@OUT_LIF_N_PRO_N_CODIGO").Value) Then
                    mRes.ProcessoId = mDac.Parameters("@OUT_LIF_N_PRO_N_CODIGO").Value
                End If
                If Not IsDBNull(mDac.Parameters("@OUT_LIF_C_LISTAACESSO").Value) Then
                    mRes.ListaAcesso = mDac.Parameters("@OUT_LIF_C_LISTAACESSO").Value
                End If
                If Not IsDBNull(mDac.Parameters("@OUT_LIF_C_LISTAACESSOEXCLUSAO").Value) Then
                    mRes.ListaAcessoExclusao = mDac.Parameters("@OUT_LIF_C_LISTAACESSOEXCLUSAO").Value
                End If
                If Not IsDBNull(mDac.Parameters("@OUT_LIF_N_PART_ID").Value) Then
                    mRes.PartId = mDac.Parameters("@OUT_LIF_N_PART_ID").Value
                End If

            Catch ex As Exception
                ' Because the defaults were set before the Try, the partly filled or default
                ' record is still returned after this log.
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, mDac.CommandText, ex.ToString, Monitoring.EventCodes.FormToolsError)
            Finally
                mDA.Close(mSession)
                mDA.Dispose()
            End Try
            Return mRes
        End Function

        ''' <summary>
        ''' Unlike the other members, which call wfc_ procedures, this one runs frm_ListFormularios.
        ''' On failure it returns the empty DataTable created before the Try, so an error is
        ''' indistinguishable from an empty list here.
        ''' </summary>
        Public Function List() As DataTable

            Dim mDac As DataAccess.Controls.DACommand = New DataAccess.Controls.DACommand("frm_ListFormularios")
            mDac.CommandType = CommandType.StoredProcedure

            Dim mDA As New Data.DataAccess
            Dim mSession As String = mDA.StartSession(Constantes.GetConnectionAlias)
            Dim mRes As New DataTable
            Try
                mRes = mDA.ExecuteDataTable(mDac, mSession)
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, mDac.CommandText, ex.ToString, Monitoring.EventCodes.FormToolsError)
            Finally
                mDA.Close(mSession)
                mDA.Dispose()
            End Try
            Return mRes
        End Function

        ''' <summary>
        ''' Sends all five fields to the update procedure, keyed by Id. The result starts False and
        ''' becomes True only after ExecuteNonQuery returns without throwing. No check is made that
        ''' a row matched.
        ''' </summary>
        Public Function Update(ByVal parListForms As ListFormsStruct, Optional ByVal execId As Integer = -1) As Boolean

            Dim mDac As DataAccess.Controls.DACommand = New DataAccess.Controls.DACommand("wfc_UpdListForms")
            mDac.CommandType = CommandType.StoredProcedure
            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_LIF_N_CODIGO", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@IN_LIF_N_CODIGO").Value = parListForms.Id

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_LIF_N_PRO_N_CODIGO", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@IN_LIF_N_PRO_N_CODIGO").Value = parListForms.ProcessoId

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_LIF_C_LISTAACESSO", DataAccess.Controls.DATypes.Db_String, 100))
            mDac.Parameters("@IN_LIF_C_LISTAACESSO").Value = parListForms.ListaAcesso

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_LIF_C_LISTAACESSOEXCLUSAO", DataAccess.Controls.DATypes.Db_String, 100))
            mDac.Parameters("@IN_LIF_C_LISTAACESSOEXCLUSAO").Value = parListForms.ListaAcessoExclusao
            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_LIF_N_PART_ID", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@IN_LIF_N_PART_ID").Value = parListForms.PartId

            Dim mRes As Boolean
            Dim mDA As New Data.DataAccess
            Dim mSession As String = mDA.StartSession(Constantes.GetConnectionAlias)

            Try
                mDA.ExecuteNonQuery(mDac, mSession)
                mRes = True

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, mDac.CommandText, ex.ToString, Monitoring.EventCodes.FormToolsError)
                ' Set explicitly so the failure path reports False regardless of the starting
                ' value.
                mRes = False
            Finally
                mDA.Close(mSession)
                mDA.Dispose()
            End Try
            Monitoring.Events.Raise(Monitoring.EventTypes.Trace, mDac.CommandText, "OK", Monitoring.EventCodes.FormToolsError)

            Return mRes
        End Function

        ''' <summary>
        ''' Shared, so it can be called without a DALListForms instance. With CommandType.Text the
        ''' string is executed as the SQL statement itself, not as a procedure name, and the
        ''' resulting rows are returned. On any exception it logs and returns Nothing rather than an
        ''' empty table, so callers must test for Nothing before using the result.
        ''' </summary>
        Shared Function TrazTabela(ByVal strQUery As String) As DataTable
            Dim mDT As DataTable
            Try
                Dim mDA As New Data.DataAccess
                Dim mSession As String = mDA.StartSession(Constantes.GetConnectionAlias)

                Dim mDac As New DataAccess.Controls.DACommand(strQUery)
                ' Text rather than StoredProcedure is what lets strQUery be a full query instead
                ' of a procedure name.
                mDac.CommandType = CommandType.Text
                mDT = mDA.ExecuteDataTable(mDac, mSession)
                mDA.Close(mSession)
                mDA.Dispose()
            Catch ex As Exception
                ' The source here is a fixed method name, not the command text as in the other
                ' members, because mDac may not exist yet if the failure happened while opening
                ' the session.
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.Management.DALListForms.TrazTabela", ex.ToString, Monitoring.EventCodes.FormToolsError)
                mDT = Nothing
            End Try

            Return mDT
        End Function
    End Class
End Namespace
