' Stores, reads and deletes per-report field settings held in the confCampos structure by running
' stored procedures through the DataAccess layer. Each method builds a DACommand, binds either
' confCampos properties or ids as typed parameters, opens its own session on the alias from
' Constantes.GetConnectionAlias, runs the command, then closes and disposes the session in a
' Finally block. Exceptions are caught and raised as SystemFailure events rather than rethrown, so
' callers receive default values (0, False, an empty confCampos or an empty DataTable) instead of
' an error. Methods share no state, so they can be called in any order.
Imports DrataVia.SeldaNia.Structs
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Data
Imports DrataVia.Monitoring

Public Class DLCampos
	''' <summary>
	''' Writes one field's settings for a report and returns the first column of the first row that
	''' rep_AtualizaCamposProc's sibling procedure rep_AtualizaCampos selects, converted to Integer.
	''' parFor_ID is sent alongside the structure's own values.
	''' </summary>
	Public Function Atualiza(ByVal parconfCampos As confCampos, ByVal parFor_ID As Integer, Optional ByVal execId As Integer = -1) As Integer
		Dim retVal As Integer
		Dim cmd As New DACommand("rep_AtualizaCampos")
		cmd.CommandType = CommandType.StoredProcedure
		cmd.Parameters.Add(New DAParameter("@IN_FOR_ID", DATypes.dtInt32))
		cmd.Parameters("@IN_FOR_ID").Value = parFor_ID
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_REP_N_CODIGO", DATypes.dtInt32))
		cmd.Parameters("@IN_CAM_N_REP_N_CODIGO").Value = parconfCampos.RepNCodigo
		' Parameter sizes here (alias 100, apelido 30) are narrower than in AtualizaCamposProc
		' (200 and 150), so strings accepted there may not fit the sizes declared here.
		cmd.Parameters.Add(New DAParameter("@IN_CAM_C_ALIAS", DATypes.dtStringVariable, 100))
		cmd.Parameters("@IN_CAM_C_ALIAS").Value = parconfCampos.cAlias
		cmd.Parameters.Add(New DAParameter("@IN_CAM_C_ACESSO", DATypes.dtStringFixed, 10))
		cmd.Parameters("@IN_CAM_C_ACESSO").Value = parconfCampos.Acesso
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_POSICAO", DATypes.dtInt32))
		cmd.Parameters("@IN_CAM_N_POSICAO").Value = parconfCampos.Posicao
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_WIDTH", DATypes.dtInt32))
		cmd.Parameters("@IN_CAM_N_WIDTH").Value = parconfCampos.Width
		cmd.Parameters.Add(New DAParameter("@IN_CAM_C_APELIDO", DATypes.dtStringFixed, 30))
		cmd.Parameters("@IN_CAM_C_APELIDO").Value = parconfCampos.Apelido
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_SEARCH_RANGE", DATypes.dtInt16))
		cmd.Parameters("@IN_CAM_N_SEARCH_RANGE").Value = parconfCampos.SearchRange
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_SEARCH_BUSCA", DATypes.dtInt16))
		cmd.Parameters("@IN_CAM_N_SEARCH_BUSCA").Value = parconfCampos.SearchBusca
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_SEARCH_FILTRO", DATypes.dtInt16))
		cmd.Parameters("@IN_CAM_N_SEARCH_FILTRO").Value = parconfCampos.SearchFiltro
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_VISIBLE", DATypes.dtInt16))
		cmd.Parameters("@IN_CAM_N_VISIBLE").Value = parconfCampos.Visible
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_ORDEM", DATypes.dtInt32))
		cmd.Parameters("@IN_CAM_N_ORDEM").Value = parconfCampos.Ordem
		' The session is started before the Try, so a failure in StartSession reaches the caller
		' directly; the catch below does not log it, and Close is not called for it.
		Dim da As New Data.DataAccess
		Dim sessionName As String = da.StartSession(Constantes.GetConnectionAlias)
		Try
			' Convert.ToInt32 turns Nothing into 0 but throws InvalidCastException on
			' DBNull.Value. For example, a procedure that selects a NULL lands in the catch, and
			' retVal keeps its default of 0.
			retVal = Convert.ToInt32(da.ExecuteScalar(cmd, sessionName))
		Catch ex As Exception
			' Logs the whole exception text and swallows it, so a return value of 0 can mean
			' either a failure or a procedure that returned 0.
			Events.Raise(EventTypes.SystemFailure, "SeldaNia.Management.DLCampos.Atualiza", ex.ToString, EventCodes.DB_NOT_DEFINED, Nothing)
		Finally
			' Runs on both success and failure, so the session is released even when ExecuteScalar
			' throws.
			da.Close(sessionName)
			da.Dispose()
		End Try
		' Raised after the Try block ends, whether or not the catch above ran, so this "OK"
		' message alone does not confirm the write succeeded.
		Events.Raise(EventTypes.Message, cmd.CommandText, "OK", EventCodes.DB_NOT_DEFINED, Nothing)
		Return retVal
	End Function
	Public Function AtualizaCamposProc(ByVal parconfCampos As confCampos, Optional ByVal execId As Integer = -1) As Integer
		Dim retVal As Integer
		Dim cmd As New DACommand("rep_AtualizaCamposProc")
		cmd.CommandType = CommandType.StoredProcedure
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_REP_N_CODIGO", DATypes.dtInt32))
		cmd.Parameters("@IN_CAM_N_REP_N_CODIGO").Value = parconfCampos.RepNCodigo
		cmd.Parameters.Add(New DAParameter("@IN_CAM_C_ALIAS", DATypes.dtStringVariable, 200))
		cmd.Parameters("@IN_CAM_C_ALIAS").Value = parconfCampos.cAlias
		cmd.Parameters.Add(New DAParameter("@IN_CAM_C_ACESSO", DATypes.dtStringFixed, 10))
		cmd.Parameters("@IN_CAM_C_ACESSO").Value = parconfCampos.Acesso
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_POSICAO", DATypes.dtInt32))
		cmd.Parameters("@IN_CAM_N_POSICAO").Value = parconfCampos.Posicao
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_WIDTH", DATypes.dtInt32))
		cmd.Parameters("@IN_CAM_N_WIDTH").Value = parconfCampos.Width
		cmd.Parameters.Add(New DAParameter("@IN_CAM_C_APELIDO", DATypes.dtStringFixed, 150))
		cmd.Parameters("@IN_CAM_C_APELIDO").Value = parconfCampos.Apelido
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_SEARCH_RANGE", DATypes.dtInt16))
		cmd.Parameters("@IN_CAM_N_SEARCH_RANGE").Value = parconfCampos.SearchRange
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_SEARCH_BUSCA", DATypes.dtInt16))
		cmd.Parameters("@IN_CAM_N_SEARCH_BUSCA").Value = parconfCampos.SearchBusca
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_SEARCH_FILTRO", DATypes.dtInt16))
		cmd.Parameters("@IN_CAM_N_SEARCH_FILTRO").Value = parconfCampos.SearchFiltro
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_VISIBLE", DATypes.dtInt16))
		cmd.Parameters("@IN_CAM_N_VISIBLE").Value = parconfCampos.Visible
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_ORDEM", DATypes.dtInt32))
		cmd.Parameters("@IN_CAM_N_ORDEM").Value = parconfCampos.Ordem
		Dim da As New Data.DataAccess
		Dim sessionName As String = da.StartSession(Constantes.GetConnectionAlias)
		Try
			' As in Atualiza, a DBNull or non-numeric scalar throws here and is logged below,
			' leaving retVal at 0.
			retVal = Convert.ToInt32(da.ExecuteScalar(cmd, sessionName))
		Catch ex As Exception
			Events.Raise(EventTypes.SystemFailure, "SeldaNia.Management.DLCampos.AtualizaCamposProc", ex.ToString, EventCodes.DB_NOT_DEFINED, Nothing)
		Finally
			da.Close(sessionName)
			da.Dispose()
		End Try
		Events.Raise(EventTypes.Message, cmd.CommandText, "OK", EventCodes.DB_NOT_DEFINED, Nothing)
		Return retVal
	End Function
	''' <summary>
	''' Deletes the field rows for one report. It returns True only when ExecuteNonQuery completes
	''' without throwing; the number of rows affected is not checked, so a report with no fields
	''' still yields True.
	''' </summary>
	Public Function DelCampos(ByVal pintReportId As Integer, Optional ByVal execId As Integer = -1) As Boolean
		Dim cmd As New DACommand("rep_DelCamposReports")
		cmd.CommandType = CommandType.StoredProcedure
		cmd.Parameters.Add(New DAParameter("@IN_REP_N_CODIGO", DATypes.dtInt32))
		cmd.Parameters("@IN_REP_N_CODIGO").Value = pintReportId
		Dim retVal As Boolean = False
		Dim da As New Data.DataAccess
		Dim sessionName As String = da.StartSession(Constantes.GetConnectionAlias)
		Try
			da.ExecuteNonQuery(cmd, sessionName)
			' Set only after the call returns, so any exception leaves retVal at its initial
			' False.
			retVal = True
		Catch ex As Exception
			Events.Raise(EventTypes.SystemFailure, "SeldaNia.Management.DLCampos.DelCampos", ex.ToString, EventCodes.DB_NOT_DEFINED, Nothing)
		Finally
			da.Close(sessionName)
			da.Dispose()
		End Try
		' The report id goes into the message text, so the event log shows which report was
		' targeted; the event fires on failure as well.
		Events.Raise(EventTypes.Message, cmd.CommandText, "Id = " & pintReportId, EventCodes.DB_NOT_DEFINED, Nothing)
		Return retVal
	End Function
	''' <summary>
	''' Looks up one field by report id, parForID and alias, and reads the procedure's answer from
	''' output parameters rather than from a result set.
	''' </summary>
	Public Function GetInfo(ByVal parRepID As Integer, ByVal parForID As Integer, ByVal parAlias As String) As confCampos
		Dim cmd As New DACommand("rep_GetCampos")
		cmd.CommandType = CommandType.StoredProcedure
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_REP_N_CODIGO", DATypes.dtInt32))
		cmd.Parameters("@IN_CAM_N_REP_N_CODIGO").Value = parRepID
		cmd.Parameters.Add(New DAParameter("@IN_FOR_ID", DATypes.dtInt32))
		cmd.Parameters("@IN_FOR_ID").Value = parForID
		cmd.Parameters.Add(New DAParameter("@IN_ALIAS", DATypes.dtStringVariable, 100))
		cmd.Parameters("@IN_ALIAS").Value = parAlias
		' Every output parameter must be declared with a direction of Output before execution, or
		' the procedure has nowhere to write its values. The acesso and apelido outputs are
		' declared at 100 characters, wider than the input sizes used by Atualiza.
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_CODIGO", DATypes.dtInt32))
		cmd.Parameters("@OUT_CAM_N_CODIGO").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_C_ALIAS", DATypes.dtStringVariable, 100))
		cmd.Parameters("@OUT_CAM_C_ALIAS").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_C_ACESSO", DATypes.dtStringFixed, 100))
		cmd.Parameters("@OUT_CAM_C_ACESSO").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_POSICAO", DATypes.dtInt32))
		cmd.Parameters("@OUT_CAM_N_POSICAO").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_WIDTH", DATypes.dtInt32))
		cmd.Parameters("@OUT_CAM_N_WIDTH").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_C_APELIDO", DATypes.dtStringFixed, 100))
		cmd.Parameters("@OUT_CAM_C_APELIDO").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_SEARCH_RANGE", DATypes.dtInt16))
		cmd.Parameters("@OUT_CAM_N_SEARCH_RANGE").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_SEARCH_BUSCA", DATypes.dtInt16))
		cmd.Parameters("@OUT_CAM_N_SEARCH_BUSCA").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_SEARCH_FILTRO", DATypes.dtInt16))
		cmd.Parameters("@OUT_CAM_N_SEARCH_FILTRO").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_VISIBLE", DATypes.dtInt16))
		cmd.Parameters("@OUT_CAM_N_VISIBLE").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_ORDEM", DATypes.dtInt32))
		cmd.Parameters("@OUT_CAM_N_ORDEM").Direction = ParameterDirection.Output

		' Created before the Try so that a failure still returns an object; any property that is
		' not filled below keeps its default value (0 or Nothing).
		Dim confCampos As New confCampos

		Dim da As New Data.DataAccess
		Dim sessionName As String = da.StartSession(Constantes.GetConnectionAlias)
		Try
			' ExecuteNonQuery is used because the data comes back through the output parameters,
			' which are only filled after the command has run.
			da.ExecuteNonQuery(cmd, sessionName)

			' Each output is checked for DBNull before CType, because CType on DBNull.Value
			' throws. A field with a NULL width, for example, leaves Width at 0 while the other
			' properties are still filled.
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_CODIGO").Value) Then confCampos.Id = CType(cmd.Parameters("@OUT_CAM_N_CODIGO").Value, Integer)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_C_ALIAS").Value) Then confCampos.cAlias = CType(cmd.Parameters("@OUT_CAM_C_ALIAS").Value, String)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_C_ACESSO").Value) Then confCampos.Acesso = CType(cmd.Parameters("@OUT_CAM_C_ACESSO").Value, String)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_POSICAO").Value) Then confCampos.Posicao = CType(cmd.Parameters("@OUT_CAM_N_POSICAO").Value, Integer)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_WIDTH").Value) Then confCampos.Width = CType(cmd.Parameters("@OUT_CAM_N_WIDTH").Value, Integer)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_C_APELIDO").Value) Then confCampos.Apelido = CType(cmd.Parameters("@OUT_CAM_C_APELIDO").Value, String)
			' The search and visible outputs are declared as dtInt16, so they are cast to Int16 to
			' match.
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_SEARCH_RANGE").Value) Then confCampos.SearchRange = CType(cmd.Parameters("@OUT_CAM_N_SEARCH_RANGE").Value, Int16)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_SEARCH_BUSCA").Value) Then confCampos.SearchBusca = CType(cmd.Parameters("@OUT_CAM_N_SEARCH_BUSCA").Value, Int16)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_SEARCH_FILTRO").Value) Then confCampos.SearchFiltro = CType(cmd.Parameters("@OUT_CAM_N_SEARCH_FILTRO").Value, Int16)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_VISIBLE").Value) Then confCampos.Visible = CType(cmd.Parameters("@OUT_CAM_N_VISIBLE").Value, Int16)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_ORDEM").Value) Then confCampos.Ordem = CType(cmd.Parameters("@OUT_CAM_N_ORDEM").Value, Integer)


		Catch ex As Exception
			' An exception partway through the reads leaves the properties assigned so far set and
			' the rest at their defaults.
			Events.Raise(EventTypes.SystemFailure, "SeldaNia.Management.DLCampos.GetInfo", ex.ToString, EventCodes.DB_NOT_DEFINED, Nothing)
		Finally
			da.Close(sessionName)
			da.Dispose()
		End Try
		' RepNCodigo is not set from the reply, so a caller that needs the report id on the result
		' must assign it itself. When no row matches and the outputs come back NULL, the result is
		' indistinguishable from a failed call.
		Return confCampos
	End Function
	''' <summary>
	''' Same as GetInfo, but it calls rep_GetCampos_Apelido and matches the field by apelido instead
	''' of alias. The output handling is identical, so any change to one method's outputs or casts
	''' likely has to be made in both.
	''' </summary>
	Public Function GetInfo_Apelido(ByVal parRepID As Integer, ByVal parForID As Integer, ByVal parApelido As String) As confCampos
		Dim cmd As New DACommand("rep_GetCampos_Apelido")
		cmd.CommandType = CommandType.StoredProcedure
		cmd.Parameters.Add(New DAParameter("@IN_CAM_N_REP_N_CODIGO", DATypes.dtInt32))
		cmd.Parameters("@IN_CAM_N_REP_N_CODIGO").Value = parRepID
		cmd.Parameters.Add(New DAParameter("@IN_FOR_ID", DATypes.dtInt32))
		cmd.Parameters("@IN_FOR_ID").Value = parForID
		cmd.Parameters.Add(New DAParameter("@IN_APELIDO", DATypes.dtStringVariable, 100))
		cmd.Parameters("@IN_APELIDO").Value = parApelido
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_CODIGO", DATypes.dtInt32))
		cmd.Parameters("@OUT_CAM_N_CODIGO").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_C_ALIAS", DATypes.dtStringVariable, 100))
		cmd.Parameters("@OUT_CAM_C_ALIAS").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_C_ACESSO", DATypes.dtStringFixed, 100))
		cmd.Parameters("@OUT_CAM_C_ACESSO").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_POSICAO", DATypes.dtInt32))
		cmd.Parameters("@OUT_CAM_N_POSICAO").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_WIDTH", DATypes.dtInt32))
		cmd.Parameters("@OUT_CAM_N_WIDTH").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_C_APELIDO", DATypes.dtStringFixed, 100))
		cmd.Parameters("@OUT_CAM_C_APELIDO").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_SEARCH_RANGE", DATypes.dtInt16))
		cmd.Parameters("@OUT_CAM_N_SEARCH_RANGE").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_SEARCH_BUSCA", DATypes.dtInt16))
		cmd.Parameters("@OUT_CAM_N_SEARCH_BUSCA").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_SEARCH_FILTRO", DATypes.dtInt16))
		cmd.Parameters("@OUT_CAM_N_SEARCH_FILTRO").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_VISIBLE", DATypes.dtInt16))
		cmd.Parameters("@OUT_CAM_N_VISIBLE").Direction = ParameterDirection.Output
		cmd.Parameters.Add(New DAParameter("@OUT_CAM_N_ORDEM", DATypes.dtInt32))
		cmd.Parameters("@OUT_CAM_N_ORDEM").Direction = ParameterDirection.Output

		Dim confCampos As New confCampos

		Dim da As New Data.DataAccess
		Dim sessionName As String = da.StartSession(Constantes.GetConnectionAlias)
		Try
			' Outputs are read only after this call returns; reading them earlier would yield
			' unset values.
			da.ExecuteNonQuery(cmd, sessionName)

			' The DBNull guards work as in GetInfo: a NULL output leaves the matching property at
			' its default.
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_CODIGO").Value) Then confCampos.Id = CType(cmd.Parameters("@OUT_CAM_N_CODIGO").Value, Integer)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_C_ALIAS").Value) Then confCampos.cAlias = CType(cmd.Parameters("@OUT_CAM_C_ALIAS").Value, String)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_C_ACESSO").Value) Then confCampos.Acesso = CType(cmd.Parameters("@OUT_CAM_C_ACESSO").Value, String)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_POSICAO").Value) Then confCampos.Posicao = CType(cmd.Parameters("@OUT_CAM_N_POSICAO").Value, Integer)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_WIDTH").Value) Then confCampos.Width = CType(cmd.Parameters("@OUT_CAM_N_WIDTH").Value, Integer)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_C_APELIDO").Value) Then confCampos.Apelido = CType(cmd.Parameters("@OUT_CAM_C_APELIDO").Value, String)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_SEARCH_RANGE").Value) Then confCampos.SearchRange = CType(cmd.Parameters("@OUT_CAM_N_SEARCH_RANGE").Value, Int16)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_SEARCH_BUSCA").Value) Then confCampos.SearchBusca = CType(cmd.Parameters("@OUT_CAM_N_SEARCH_BUSCA").Value, Int16)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_SEARCH_FILTRO").Value) Then confCampos.SearchFiltro = CType(cmd.Parameters("@OUT_CAM_N_SEARCH_FILTRO").Value, Int16)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_VISIBLE").Value) Then confCampos.Visible = CType(cmd.Parameters("@OUT_CAM_N_VISIBLE").Value, Int16)
			If Not IsDBNull(cmd.Parameters("@OUT_CAM_N_ORDEM").Value) Then confCampos.Ordem = CType(cmd.Parameters("@OUT_CAM_N_ORDEM").Value, Integer)


		Catch ex As Exception
			Events.Raise(EventTypes.SystemFailure, "SeldaNia.Management.DLCampos.GetInfo_Apelido", ex.ToString, EventCodes.DB_NOT_DEFINED, Nothing)
		Finally
			da.Close(sessionName)
			da.Dispose()
		End Try
		' An apelido that matches nothing returns a structure with Id 0 when the procedure leaves
		' its outputs NULL.
		Return confCampos
	End Function
	''' <summary>
	''' Returns every field row for a report as a DataTable whose columns are whatever
	''' rep_ListCampos selects; no mapping to confCampos is done here.
	''' </summary>
	Public Function List(ByVal pintReportsId As Integer) As DataTable
		Dim cmd As New DACommand("rep_ListCampos")
		cmd.CommandType = CommandType.StoredProcedure
		cmd.Parameters.Add(New DAParameter("@IN_REP_N_CODIGO", DATypes.dtInt32))
		cmd.Parameters("@IN_REP_N_CODIGO").Value = pintReportsId
		Dim da As New Data.DataAccess
		Dim sessionName As String = da.StartSession(Constantes.GetConnectionAlias)
		' Initialized to an empty table so that, if ExecuteDataTable throws, the caller gets a
		' table with no rows and no columns instead of Nothing.
		Dim dt As New DataTable
		Try
			dt = da.ExecuteDataTable(cmd, sessionName)
		Catch ex As Exception
			Events.Raise(EventTypes.SystemFailure, "SeldaNia.Management.DLCampos.List", ex.ToString, EventCodes.DB_NOT_DEFINED, Nothing)
		Finally
			' Unlike the write and delete methods, List and the GetInfo methods raise no Message
			' event on completion; only failures are logged.
			da.Close(sessionName)
			da.Dispose()
		End Try
		Return dt
	End Function
End Class
