' Stores, lists and deletes report filter rows by calling one stored procedure per operation on a
' database session from the alias in Constantes.GetConnectionAlias. Every method builds a
' DACommand, opens its own session, runs the command, and closes and disposes the session in a
' Finally block, so no connection is shared between calls and none needs to be set up first. Any
' exception is caught and reported through Events.Raise rather than thrown. Callers therefore get
' a default result instead: 0, an empty DataTable or False.
Imports DrataVia.Data
Imports DrataVia.ConnectionString
Imports DrataVia.DataAccess
Imports DrataVia.SeldaNia.Structs
Imports DrataVia.Monitoring
Imports DrataVia.DataAccess.Controls

Public Class DLFiltros

    ''' <summary>
    ''' Passes the five filter fields to rep_AddFiltros and returns the procedure's scalar result as
    ''' the new ID. If any step throws, intIDReturn is never assigned and 0 comes back. A null
    ''' scalar also converts to 0. A DBNull scalar makes Convert.ToInt32 throw, which is caught, so
    ''' that case returns 0 as well.
    ''' </summary>
    Public Function Add(ByVal parconfFiltros As confFiltros, Optional ByVal execId As Integer = -1) As Integer

        Const procName As String = "SeldaNia.Management.DLFiltros.Add"

        Dim intIDReturn As Int32
        Dim daCmd As New DACommand("rep_AddFiltros")

        daCmd.CommandType = CommandType.StoredProcedure

        daCmd.Parameters.Add( New DAParameter("@IN_FIL_C_CAM_ALIAS", DATypes.dbString, 50 ))
        daCmd.Parameters("@IN_FIL_C_CAM_ALIAS").Value = parconfFiltros.CampoAlias

        daCmd.Parameters.Add(New DAParameter("@IN_FIL_N_REP_N_CODIGO", DATypes.dbInteger))
        daCmd.Parameters("@IN_FIL_N_REP_N_CODIGO").Value = parconfFiltros.RepNCodigo

        daCmd.Parameters.Add(New DAParameter("@IN_FIL_C_OPERACAO", DATypes.dbChar, 2))
        daCmd.Parameters("@IN_FIL_C_OPERACAO").Value = parconfFiltros.Operacao

        daCmd.Parameters.Add(New DAParameter("@IN_FIL_C_VALOR_COMPARACAO", DATypes.dbVarchar, 100))
        daCmd.Parameters("@IN_FIL_C_VALOR_COMPARACAO").Value = parconfFiltros.ValorComparacao

        daCmd.Parameters.Add(New DAParameter("@IN_FIL_C_TIPO_COMPARACAO", DATypes.dbChar, 10))
        daCmd.Parameters("@IN_FIL_C_TIPO_COMPARACAO").Value = parconfFiltros.TipoComparacao

        With New Data.DataAccess
            ' The connKey returned here identifies this call's session and must be passed to every
            ' Execute and to Close on the same DataAccess instance.
            Dim connKey As String = .StartSession(Constantes.GetConnectionAlias)

            Try
                intIDReturn = Convert.ToInt32(.ExecuteScalar(daCmd, connKey))
                Events.Raise(EventTypes.Info, daCmd.CommandText, "OK", EventCodes.DL, Nothing)
            Catch ex As Exception
                Events.Raise(EventTypes.Error_, procName, ex.ToString, EventCodes.DL, Nothing)
            Finally
                ' Runs on both success and failure, so the session is released even when the
                ' command throws.
                .Close(connKey)
                .Dispose()
            End Try
        End With

        Return intIDReturn
    End Function

    ''' <summary>
    ''' Returns the filter rows for one report ID. On error the empty DataTable created below is
    ''' returned, so callers see an error the same way as a report that has no filters.
    ''' </summary>
    Public Function ListFiltro(ByVal pintRelatorioId As Integer) As DataTable

        Const procName As String = "SeldaNia.Management.DLFiltros.ListFiltro"

        Dim daCmd As New DACommand("rep_ListFiltro")

        daCmd.CommandType = CommandType.StoredProcedure

        daCmd.Parameters.Add(New DAParameter("@IN_RELATORIOID", DATypes.dbInteger))
        daCmd.Parameters("@IN_RELATORIOID").Value = pintRelatorioId

        Dim listTable As New DataTable

        With New Data.DataAccess
            Dim connKey As String = .StartSession(Constantes.GetConnectionAlias)

            Try
                listTable = .ExecuteDataTable(daCmd, connKey)
            Catch ex As Exception
                Events.Raise(EventTypes.Error_, procName, ex.ToString, EventCodes.DL, Nothing)
            Finally
                .Close(connKey)
                .Dispose()
            End Try
        End With
        Return listTable
    End Function

    ''' <summary>
    ''' Deletes a single filter by its own code. The result is True whenever ExecuteNonQuery does
    ''' not throw; the number of affected rows is not checked, so an ID that does not exist still
    ''' gives True.
    ''' </summary>
    Public Function Del(ByVal parId As Integer, Optional ByVal execId As Integer = -1) As Boolean
        Const procName As String = "SeldaNia.Management.DLFiltros.Del"

        Dim daCmd As New DACommand("rep_DelFiltros")

        daCmd.CommandType = CommandType.StoredProcedure

        daCmd.Parameters.Add(New DAParameter("@IN_FIL_N_CODIGO", DATypes.dbInteger))
        daCmd.Parameters("@IN_FIL_N_CODIGO").Value = parId

        Dim ret As Boolean = False

        With New Data.DataAccess
            Dim connKey As String = .StartSession(Constantes.GetConnectionAlias)

            Try
                .ExecuteNonQuery(daCmd, connKey)
                ret = True
            Catch ex As Exception
                Events.Raise(EventTypes.Error_, procName, ex.ToString, EventCodes.DL, Nothing)
            Finally
                .Close(connKey)
                .Dispose()
            End Try
        End With
        ' This info event is raised after the session is closed and whether or not the delete
        ' succeeded.
        Events.Raise(EventTypes.Info, daCmd.CommandText, "Id = " & parId, EventCodes.DL, Nothing)
        Return ret
    End Function

    ''' <summary>
    ''' Deletes by report code rather than by filter code, so it removes every filter the procedure
    ''' links to that report. It follows the same True-unless-exception rule as Del.
    ''' </summary>
    Public Function DelFiltrosReport(ByVal parRepID As Integer, Optional ByVal execId As Integer = -1) As Boolean
        Const procName As String = "SeldaNia.Management.DLFiltros.DelFiltrosReport"

        Dim daCmd As New DACommand("rep_DelFiltrosReport")

        daCmd.CommandType = CommandType.StoredProcedure

        daCmd.Parameters.Add(New DAParameter("@IN_REP_N_CODIGO", DATypes.dbInteger))
        daCmd.Parameters("@IN_REP_N_CODIGO").Value = parRepID

        Dim ret As Boolean = False

        With New Data.DataAccess
            Dim connKey As String = .StartSession(Constantes.GetConnectionAlias)

            Try
                .ExecuteNonQuery(daCmd, connKey)
                ret = True
            Catch ex As Exception
                Events.Raise(EventTypes.Error_, procName, ex.ToString, EventCodes.DL, Nothing)
            Finally
                .Close(connKey)
                .Dispose()
            End Try
        End With
        Events.Raise(EventTypes.Info, daCmd.CommandText, "Id = " & parRepID, EventCodes.DL, Nothing)
        Return ret
    End Function

    ''' <summary>
    ''' Lists all filters with no parameters. The Return sits inside the With block, but the Finally
    ''' has already closed the session by the time it runs.
    ''' </summary>
    Public Function List() As DataTable

        Const procName As String = "SeldaNia.Management.DLFiltros.List"

        Dim daCmd As New DACommand("rep_ListconfFiltros")

        daCmd.CommandType = CommandType.StoredProcedure

        With New Data.DataAccess
            Dim connKey As String = .StartSession(Constantes.GetConnectionAlias)

            Dim listTable As New DataTable

            Try
                listTable = .ExecuteDataTable(daCmd, connKey)
            Catch ex As Exception
                Events.Raise(EventTypes.Error_, procName, ex.ToString, EventCodes.DL, Nothing)
            Finally
                .Close(connKey)
                .Dispose()
            End Try
            Return listTable
        End With
    End Function

End Class
