' Wraps the stored procedures that add, delete, read, list and update the form name linked to an
' activity code. Each method builds its own command and opens its own data-access session under
' the shared connection alias, so no state is shared between calls. The session key from
' StartSession is passed to the execute call, and the session is closed and disposed in Finally
' whether or not execution succeeded. Errors during execution are logged as error events and not
' rethrown. Each method then returns a default: 0, False, a record with an empty Forms, or an
' empty table.
Imports DrataVia.SelbeRa.Structs

Namespace DataLayer


    Public Class DALAppendForms
        ''' <summary>
        ''' Sends the activity code and form name to the add procedure and returns the first value
        ''' it yields, converted to Integer. If execution throws, mRes is never assigned and 0 is
        ''' returned. A Nothing scalar also gives 0 through Convert.ToInt32. A DBNull scalar makes
        ''' Convert.ToInt32 throw InvalidCastException, which the Catch logs, so that case also ends
        ''' in 0.
        ''' </summary>
        Public Function Add(ByVal parAppendForms As AppendForms, Optional ByVal execId As Integer = -1) As Integer

            Dim mDac As DataAccess.Controls.DACommand = New DataAccess.Controls.DACommand("wfc_AddAppendForms")
            mDac.CommandType = CommandType.StoredProcedure

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_APF_N_ATV_N_CODIGO", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@IN_APF_N_ATV_N_CODIGO").Value = parAppendForms.AtvNCodigo

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_APF_C_FORMS", DataAccess.Controls.DATypes.Db_String, 50))
            mDac.Parameters("@IN_APF_C_FORMS").Value = parAppendForms.Forms


            Dim mDA As New Data.DataAccess
            ' The session is opened before the Try, so an exception from StartSession reaches the
            ' caller instead of being logged. The execute call below must use this same session
            ' key.
            Dim mSession As String = mDA.StartSession(Constantes.GetConnectionAlias)
            Dim mRes As Integer

            Try
                mRes = Convert.ToInt32(mDA.ExecuteScalar(mDac, mSession))
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.DALAppendForms.Add", ex.ToString, Monitoring.EventCodes.FormToolsError)
                ' A second error event records the form name and activity code, so the failed
                ' input can be matched with the stack trace logged just above.
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.DALAppendForms.Add", "FormName: " & parAppendForms.Forms & " ActivityId: " & parAppendForms.AtvNCodigo, Monitoring.EventCodes.FormToolsError)
            Finally
                ' Close and Dispose run on both success and failure, so the session opened before
                ' the Try is released on every path that reached it.
                mDA.Close(mSession)
                mDA.Dispose()
            End Try

            Monitoring.Events.Raise(Monitoring.EventTypes.Trace, mDac.CommandText, "OK", Monitoring.EventCodes.FormToolsError)
            Return mRes
        End Function

        ''' <summary>
        ''' Returns True whenever the delete procedure runs without an exception. The number of
        ''' affected rows is not checked, so a code with no stored row still yields True. Returns
        ''' False only when execution throws.
        ''' </summary>
        Public Function Del(ByVal parAtvNCodigo As Integer, Optional ByVal execId As Integer = -1) As Boolean

            Dim mDac As DataAccess.Controls.DACommand = New DataAccess.Controls.DACommand("wfc_DelAppendForms")
            mDac.CommandType = CommandType.StoredProcedure
            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_APF_N_ATV_N_CODIGO", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@IN_APF_N_ATV_N_CODIGO").Value = parAtvNCodigo

            Dim mRes As Boolean = False
            Dim mDA As New Data.DataAccess
            Dim mSession As String = mDA.StartSession(Constantes.GetConnectionAlias)

            Try
                mDA.ExecuteNonQuery(mDac, mSession)
                mRes = True
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.DALAppendForms.Del", ex.ToString, Monitoring.EventCodes.FormToolsError)
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.DALAppendForms.Del", "ActivityId: " & parAtvNCodigo, Monitoring.EventCodes.FormToolsError)
            Finally
                mDA.Close(mSession)
                mDA.Dispose()
            End Try

            Monitoring.Events.Raise(Monitoring.EventTypes.Trace, mDac.CommandText, "AtvNCodigo = " & parAtvNCodigo, Monitoring.EventCodes.FormToolsError)
            Return mRes
        End Function

        ''' <summary>
        ''' Reads the form name for one activity through an output parameter rather than a result
        ''' set. The record is prefilled with the requested code and an empty Forms before the Try.
        ''' A failed call or a DBNull output therefore still returns a record, with Forms = "".
        ''' </summary>
        Public Function GetInfo(ByVal parAtvNCodigo As Integer) As AppendForms

            Dim mDac As DataAccess.Controls.DACommand = New DataAccess.Controls.DACommand("wfc_GetAppendForms")
            mDac.CommandType = CommandType.StoredProcedure
            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_APF_N_ATV_N_CODIGO", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@IN_APF_N_ATV_N_CODIGO").Value = parAtvNCodigo

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_APF_C_FORMS", DataAccess.Controls.DATypes.Db_String, 50))
            ' Marking the parameter as Output lets its value be read back from the command after
            ' ExecuteNonQuery returns.
            mDac.Parameters("@OUT_APF_C_FORMS").Direction = ParameterDirection.Output


            Dim mRes As New AppendForms
            Dim mDA As New Data.DataAccess
            Dim mSession As String = mDA.StartSession(Constantes.GetConnectionAlias)
            mRes.AtvNCodigo = parAtvNCodigo
            mRes.Forms = ""

            Try
                mDA.ExecuteNonQuery(mDac, mSession)
                ' The DBNull test comes first because converting DBNull to a String throws;
                ' skipping the assignment keeps the empty default.
                If Not IsDBNull(mDac.Parameters("@OUT_APF_C_FORMS").Value) Then
                    mRes.Forms = mDac.Parameters("@OUT_APF_C_FORMS").Value
                End If

            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.DALAppendForms.GetInfo", ex.ToString, Monitoring.EventCodes.FormToolsError)
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.DALAppendForms.GetInfo", "ActivityId: " & parAtvNCodigo, Monitoring.EventCodes.FormToolsError)
            Finally
                mDA.Close(mSession)
                mDA.Dispose()
            End Try
            Return mRes
        End Function

        ''' <summary>
        ''' Returns all rows the list procedure yields. On failure the empty DataTable created
        ''' before the Try is returned, so an error and an empty result look the same to the caller.
        ''' </summary>
        Public Function List() As DataTable

            Dim mDac As DataAccess.Controls.DACommand = New DataAccess.Controls.DACommand("wfc_ListAppendForms")
            mDac.CommandType = CommandType.StoredProcedure

            Dim mDA As New Data.DataAccess
            Dim mSession As String = mDA.StartSession(Constantes.GetConnectionAlias)
            Dim mRes As New DataTable
            Try
                mRes = mDA.ExecuteDataTable(mDac, mSession)
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.DALAppendForms.List", ex.ToString, Monitoring.EventCodes.FormToolsError)
            Finally
                mDA.Close(mSession)
                mDA.Dispose()
            End Try
            Return mRes
        End Function

        ''' <summary>
        ''' mRes starts as False (the Boolean default) and becomes True only after ExecuteNonQuery
        ''' returns without throwing. As in Del, whether a row actually matched is not checked.
        ''' </summary>
        Public Function Update(ByVal parAppendForms As AppendForms, Optional ByVal execId As Integer = -1) As Boolean

            Dim mDac As DataAccess.Controls.DACommand = New DataAccess.Controls.DACommand("wfc_UpdAppendForms")
            mDac.CommandType = CommandType.StoredProcedure
            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_APF_N_ATV_N_CODIGO", DataAccess.Controls.DATypes.Db_Numeric))
            mDac.Parameters("@IN_APF_N_ATV_N_CODIGO").Value = parAppendForms.AtvNCodigo

            mDac.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_APF_C_FORMS", DataAccess.Controls.DATypes.Db_String, 50))
            mDac.Parameters("@IN_APF_C_FORMS").Value = parAppendForms.Forms

            Dim mRes As Boolean
            Dim mDA As New Data.DataAccess
            Dim mSession As String = mDA.StartSession(Constantes.GetConnectionAlias)

            Try
                mDA.ExecuteNonQuery(mDac, mSession)
                mRes = True
            Catch ex As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.DALAppendForms.Update", ex.ToString, Monitoring.EventCodes.FormToolsError)
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "SelbeRa.DALAppendForms.Update", "FormName: " & parAppendForms.Forms & " ActivityId: " & parAppendForms.AtvNCodigo, Monitoring.EventCodes.FormToolsError)
                ' Explicitly resets the result so a failed update always reports False.
                mRes = False
            Finally
                mDA.Close(mSession)
                mDA.Dispose()
            End Try
            Monitoring.Events.Raise(Monitoring.EventTypes.Trace, mDac.CommandText, "OK", Monitoring.EventCodes.FormToolsError)

            Return mRes
        End Function

    End Class
End Namespace
