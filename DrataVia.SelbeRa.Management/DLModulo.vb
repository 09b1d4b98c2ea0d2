' Wraps the module stored procedures for create, delete, lookup by numeric code or by item id,
' listing and update. Each method builds its own DACommand with typed parameters, opens a session
' on Data.DataAccess under the alias from Constantes.GetConnectionAlias, runs the command, then
' closes and disposes the session in a Finally block. Exceptions from the command are not
' rethrown: they are raised as Err monitoring events with code 105000, and the caller only sees a
' default return value. No state is shared between calls, so the methods can be called in any
' order, and the UserID argument each one takes is never passed into a command.
Imports DrataVia.SelbeRa.Structs

''' <summary>
''' Stateless: there are no fields, and every method creates and releases its own command and
''' session, so one instance can serve any number of calls.
''' </summary>
Public Class DLModulo

    ''' <summary>
    ''' Returns the scalar from frm_AddModulo converted to Int32, or 0 when the call fails.
    ''' Categoria is not sent here; of the two writers, only Update sends it.
    ''' </summary>
    Public Function Add(ByVal parModulo As DrataVia.SelbeRa.Structs.confModulo, ByVal UserID As Integer) As Integer

        Dim objDB As New DataAccess.Controls.DACommand("frm_AddModulo")
        objDB.CommandType = System.Data.CommandType.StoredProcedure
        ' The sizes 40, 15, 100 and 150 match the output parameters in GetInfo and GetInfoItemID
        ' and the inputs in Update, so a column size change needs the same edit in all of them.
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_C_TITULO", DataAccess.Controls.DATypes.DBVarChar, 40))
        objDB.Parameters("@IN_MOD_C_TITULO").Value = parModulo.Titulo
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_C_NOME_CONTROLE", DataAccess.Controls.DATypes.DBVarChar, 15))
        objDB.Parameters("@IN_MOD_C_NOME_CONTROLE").Value = parModulo.NomeControle
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_C_TIPO_CONTROLE", DataAccess.Controls.DATypes.DBVarChar, 100))
        objDB.Parameters("@IN_MOD_C_TIPO_CONTROLE").Value = parModulo.TipoControle
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_C_ICONE", DataAccess.Controls.DATypes.DBVarChar, 150))
        objDB.Parameters("@IN_MOD_C_ICONE").Value = parModulo.Icone
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_C_IMAGEM_CONTROLE", DataAccess.Controls.DATypes.DBVarChar, 150))
        objDB.Parameters("@IN_MOD_C_IMAGEM_CONTROLE").Value = parModulo.ImagemControle

        Dim objDA As Data.DataAccess = New Data.DataAccess
        ' StartSession runs before the Try block, so an exception while opening the session is not
        ' caught or logged here and reaches the caller. The returned id must be passed to every
        ' Execute call and to Close.
        Dim NewConnectedID As String = objDA.StartSession(Constantes.GetConnectionAlias)
        Dim prmReturn As Integer

        Try
            Dim tmpValue As Object = objDA.ExecuteScalar(objDB, NewConnectedID)
            ' Convert.ToInt32 turns Nothing into 0 and a scalar of 17 or "17" into 17. A DBNull
            ' scalar throws InvalidCastException, which the Catch below logs, leaving the result
            ' at 0.
            prmReturn = Convert.ToInt32(tmpValue)
        Catch SqlEx As Exception
            ' The full exception text goes into the event with code 105000, the same code used
            ' throughout this class, and execution continues after the Finally.
            Monitoring.Events.Raise(Monitoring.EventTypes.Err, objDB.CommandText, SqlEx.ToString, 105000, Nothing)
        Finally
            objDA.Close(NewConnectedID)
            objDA.Dispose()
        End Try

        ' Registra Evento
        Monitoring.Events.Raise(Monitoring.EventTypes.Info, objDB.CommandText, "OK", 105000, Nothing)

        ' The Info "OK" event above is raised after the Try whatever the outcome, so a failed
        ' insert logs both an Err and an Info event; only the 0 return tells the caller it failed.
        Return prmReturn

    End Function 'Add

    ''' <summary>
    ''' Returns True when ExecuteNonQuery completes without an exception. Affected rows are not
    ''' checked, so deleting a code that does not exist also returns True unless the procedure
    ''' itself raises an error.
    ''' </summary>
    Public Function Del(ByVal parId As Integer, ByVal UserID As Integer) As Boolean

        Dim objDB As New DataAccess.Controls.DACommand("frm_DelModulo")
        objDB.CommandType = System.Data.CommandType.StoredProcedure
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_N_CODIGO", DataAccess.Controls.DATypes.DBInt))
        objDB.Parameters("@IN_MOD_N_CODIGO").Value = parId

        ' Starts False so that any exception leaves the method reporting failure.
        Dim retorno As Boolean = False

        Dim objDA As New Data.DataAccess
        Dim NewConnectedID As String
        NewConnectedID = objDA.StartSession(Constantes.GetConnectionAlias)

        Try
            objDA.ExecuteNonQuery(objDB, NewConnectedID)
            ' Set only after the call returns, so an exception skips it and the result stays
            ' False.
            retorno = True
        Catch sqlEx As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Err, objDB.CommandText, sqlEx.ToString, 105000, Nothing)
        Finally
            objDA.Close(NewConnectedID)
            objDA.Dispose()
        End Try

        ' Registra Evento
        Monitoring.Events.Raise(Monitoring.EventTypes.Info, objDB.CommandText, "Id = " & parId, 105000, Nothing)

        ' The Info event logged just before this line carries the code, for example "Id = 12", and
        ' is raised after both success and failure.
        Return retorno

    End Function 'Del

    ''' <summary>
    ''' Reads one module through output parameters, not a result set. The struct is prefilled so
    ''' that any missing or NULL output comes back as "", and ID always echoes parId, so a code that
    ''' is not found cannot be told apart by its ID. No Info event is raised here.
    ''' </summary>
    Public Function GetInfo(ByVal parId As Integer, ByVal UserID As Integer) As DrataVia.SelbeRa.Structs.confModulo

        Dim objDB As New DataAccess.Controls.DACommand("frm_GetModulo")
        objDB.CommandType = System.Data.CommandType.StoredProcedure
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_N_CODIGO", DataAccess.Controls.DATypes.DBInt))
        objDB.Parameters("@IN_MOD_N_CODIGO").Value = parId
        ' The two 36-character fixed-length outputs, owner id and item id, are returned as strings
        ' unchanged.
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_OWNERID", DataAccess.Controls.DATypes.DBChar, 36))
        objDB.Parameters("@OUT_MOD_C_OWNERID").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_ITEMID", DataAccess.Controls.DATypes.DBChar, 36))
        objDB.Parameters("@OUT_MOD_C_ITEMID").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_TITULO", DataAccess.Controls.DATypes.DBVarChar, 40))
        objDB.Parameters("@OUT_MOD_C_TITULO").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_NOME_CONTROLE", DataAccess.Controls.DATypes.DBVarChar, 15))
        objDB.Parameters("@OUT_MOD_C_NOME_CONTROLE").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_TIPO_CONTROLE", DataAccess.Controls.DATypes.DBVarChar, 100))
        objDB.Parameters("@OUT_MOD_C_TIPO_CONTROLE").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_ICONE", DataAccess.Controls.DATypes.DBVarChar, 150))
        objDB.Parameters("@OUT_MOD_C_ICONE").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_IMAGEM_CONTROLE", DataAccess.Controls.DATypes.DBVarChar, 150))
        objDB.Parameters("@OUT_MOD_C_IMAGEM_CONTROLE").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_CATEGORIA", DataAccess.Controls.DATypes.DBVarChar, 40))
        objDB.Parameters("@OUT_MOD_C_CATEGORIA").Direction = System.Data.ParameterDirection.Output

        ' The struct is built before the session opens and is returned even when the call fails.
        Dim retorno As New DrataVia.SelbeRa.Structs.confModulo

        Dim objDA As New Data.DataAccess
        Dim NewConnectedID As String
        NewConnectedID = objDA.StartSession(Constantes.GetConnectionAlias)

        ' The defaults are set before the Try, so an exception in ExecuteNonQuery returns this
        ' exact struct with parId and empty strings.
        retorno.ID = parId
        retorno.OwnerID = ""
        retorno.ItemID = ""
        retorno.Titulo = ""
        retorno.NomeControle = ""
        retorno.TipoControle = ""
        retorno.Icone = ""
        retorno.ImagemControle = ""
        retorno.Categoria = ""
        Try
            ' Output values can only be read after ExecuteNonQuery has returned. Each IsDBNull
            ' check keeps the "" default when the procedure leaves that output NULL.
            objDA.ExecuteNonQuery(objDB, NewConnectedID)
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_OWNERID").Value) Then
                retorno.OwnerID = objDB.Parameters("@OUT_MOD_C_OWNERID").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_ITEMID").Value) Then
                retorno.ItemID = objDB.Parameters("@OUT_MOD_C_ITEMID").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_TITULO").Value) Then
                retorno.Titulo = objDB.Parameters("@OUT_MOD_C_TITULO").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_NOME_CONTROLE").Value) Then
                retorno.NomeControle = objDB.Parameters("@OUT_MOD_C_NOME_CONTROLE").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_TIPO_CONTROLE").Value) Then
                retorno.TipoControle = objDB.Parameters("@OUT_MOD_C_TIPO_CONTROLE").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_ICONE").Value) Then
                retorno.Icone = objDB.Parameters("@OUT_MOD_C_ICONE").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_IMAGEM_CONTROLE").Value) Then
                retorno.ImagemControle = objDB.Parameters("@OUT_MOD_C_IMAGEM_CONTROLE").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_CATEGORIA").Value) Then
                retorno.Categoria = objDB.Parameters("@OUT_MOD_C_CATEGORIA").Value.ToString()
            End If
        Catch sqlEx As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Err, objDB.CommandText, sqlEx.ToString, 105000, Nothing)
        Finally
            ' Closing in Finally releases the session on both paths, after the output values have
            ' already been copied into retorno.
            objDA.Close(NewConnectedID)

            objDA.Dispose()
        End Try

        Return retorno

    End Function 'GetInfo

    ''' <summary>
    ''' Returns the rows from frm_ListModulo as a DataTable. If an error occurs, the new DataTable
    ''' with no columns and no rows is returned instead, so callers should not assume columns exist.
    ''' </summary>
    Public Function List(ByVal UserID As Integer, Optional ByVal pstrCategoria As String = "", Optional ByVal pblnTodos As Boolean = False) As System.Data.DataTable

        Dim objDB As New DataAccess.Controls.DACommand("frm_ListModulo")
        objDB.CommandType = System.Data.CommandType.StoredProcedure
        Dim objDA As New Data.DataAccess
        Dim NewConnectedID As String
        NewConnectedID = objDA.StartSession(Constantes.GetConnectionAlias)

        ' Initialised here so the caller receives an empty table, not Nothing, when the command
        ' fails.
        Dim retorno As New System.Data.DataTable

        Try
            ' The parameters are added inside the Try, so a failure while building them is also
            ' logged instead of thrown. @IN_CATEGORIA is always sent, as "" when no category is
            ' given.
            objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_CATEGORIA", DataAccess.Controls.DATypes.DBVarChar, 40))
            objDB.Parameters("@IN_CATEGORIA").Value = pstrCategoria
            ' @IN_TODOS is added only when pblnTodos is True, so otherwise the procedure's own
            ' default applies. For example, List(5) sends only @IN_CATEGORIA = "", while List(5,
            ' "X", True) also sends @IN_TODOS = 1.
            If pblnTodos Then
                objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_TODOS", DataAccess.Controls.DATypes.DBSmallInt))
                objDB.Parameters("@IN_TODOS").Value = 1
            End If
            retorno = objDA.ExecuteDataTable(objDB, NewConnectedID)

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Err, objDB.CommandText, ex.ToString, 105000, Nothing)
        Finally
            objDA.Close(NewConnectedID)

            objDA.Dispose()
        End Try

        Return retorno

    End Function 'List

    ''' <summary>
    ''' Rewrites every editable column of the module identified by parModulo.ID, including
    ''' Categoria. Returns True when ExecuteNonQuery does not throw and False otherwise; affected
    ''' rows are not checked, so an unknown ID still returns True.
    ''' </summary>
    Public Function Update(ByVal parModulo As DrataVia.SelbeRa.Structs.confModulo, ByVal UserID As Integer) As Boolean

        Dim objDB As New DataAccess.Controls.DACommand("frm_UpdModulo")
        objDB.CommandType = System.Data.CommandType.StoredProcedure
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_N_CODIGO", DataAccess.Controls.DATypes.DBInt))
        objDB.Parameters("@IN_MOD_N_CODIGO").Value = parModulo.ID
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_C_TITULO", DataAccess.Controls.DATypes.DBVarChar, 40))
        objDB.Parameters("@IN_MOD_C_TITULO").Value = parModulo.Titulo
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_C_NOME_CONTROLE", DataAccess.Controls.DATypes.DBVarChar, 15))
        objDB.Parameters("@IN_MOD_C_NOME_CONTROLE").Value = parModulo.NomeControle
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_C_TIPO_CONTROLE", DataAccess.Controls.DATypes.DBVarChar, 100))
        objDB.Parameters("@IN_MOD_C_TIPO_CONTROLE").Value = parModulo.TipoControle
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_C_ICONE", DataAccess.Controls.DATypes.DBVarChar, 150))
        objDB.Parameters("@IN_MOD_C_ICONE").Value = parModulo.Icone
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_C_IMAGEM_CONTROLE", DataAccess.Controls.DATypes.DBVarChar, 150))
        objDB.Parameters("@IN_MOD_C_IMAGEM_CONTROLE").Value = parModulo.ImagemControle
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_MOD_C_CATEGORIA", DataAccess.Controls.DATypes.DBVarChar, 40))
        objDB.Parameters("@IN_MOD_C_CATEGORIA").Value = parModulo.Categoria

        ' Assigned explicitly on both the success and the Catch path.
        Dim retorno As Boolean
        Dim objDA As New Data.DataAccess
        Dim NewConnectedID As String
        NewConnectedID = objDA.StartSession(Constantes.GetConnectionAlias)

        Try
            ' The result stays True only if this call returns without an exception.
            objDA.ExecuteNonQuery(objDB, NewConnectedID)
            retorno = True
        Catch sqlEx As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Err, objDB.CommandText, sqlEx.ToString(), 105000, Nothing)
            retorno = False
        Finally
            objDA.Close(NewConnectedID)
            objDA.Dispose()
        End Try

        ' Registra Evento
        Monitoring.Events.Raise(Monitoring.EventTypes.Info, objDB.CommandText, "OK", 105000, Nothing)

        ' As in Add, the Info "OK" event is raised even after a failure, so the return value is
        ' the only reliable outcome for the caller.
        Return retorno

    End Function 'Update

    ''' <summary>
    ''' Looks a module up by its 36-character item id instead of its numeric code, returning the
    ''' same struct shape as GetInfo. ID starts at 0 and ItemID at the requested value, so a lookup
    ''' that finds nothing returns ID 0 with empty text fields. No Info event is raised.
    ''' </summary>
    Public Function GetInfoItemID(ByVal pstrItemID As String, ByVal UserID As Integer) As DrataVia.SelbeRa.Structs.confModulo

        Dim objDB As New DataAccess.Controls.DACommand("frm_GetModuloItemID")
        objDB.CommandType = System.Data.CommandType.StoredProcedure
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_ITEMID", DataAccess.Controls.DATypes.DBChar, 36))
        objDB.Parameters("@IN_ITEMID").Value = pstrItemID
        ' This output is declared BigInt while the struct's ID is filled through Convert.ToInt32
        ' below.
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_N_CODIGO", DataAccess.Controls.DATypes.DBBigInt))
        objDB.Parameters("@OUT_MOD_N_CODIGO").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_OWNERID", DataAccess.Controls.DATypes.DBChar, 36))
        objDB.Parameters("@OUT_MOD_C_OWNERID").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_ITEMID", DataAccess.Controls.DATypes.DBChar, 36))
        objDB.Parameters("@OUT_MOD_C_ITEMID").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_TITULO", DataAccess.Controls.DATypes.DBVarChar, 40))
        objDB.Parameters("@OUT_MOD_C_TITULO").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_NOME_CONTROLE", DataAccess.Controls.DATypes.DBVarChar, 15))
        objDB.Parameters("@OUT_MOD_C_NOME_CONTROLE").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_TIPO_CONTROLE", DataAccess.Controls.DATypes.DBVarChar, 100))
        objDB.Parameters("@OUT_MOD_C_TIPO_CONTROLE").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_ICONE", DataAccess.Controls.DATypes.DBVarChar, 150))
        objDB.Parameters("@OUT_MOD_C_ICONE").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_IMAGEM_CONTROLE", DataAccess.Controls.DATypes.DBVarChar, 150))
        objDB.Parameters("@OUT_MOD_C_IMAGEM_CONTROLE").Direction = System.Data.ParameterDirection.Output
        objDB.Parameters.Add(New DataAccess.Controls.DAParameter("@OUT_MOD_C_CATEGORIA", DataAccess.Controls.DATypes.DBVarChar, 40))
        objDB.Parameters("@OUT_MOD_C_CATEGORIA").Direction = System.Data.ParameterDirection.Output

        Dim retorno As New DrataVia.SelbeRa.Structs.confModulo

        Dim objDA As New Data.DataAccess
        Dim NewConnectedID As String

        NewConnectedID = objDA.StartSession(Constantes.GetConnectionAlias)

        ' These defaults are what the caller receives if the command throws or returns only NULL
        ' outputs.
        retorno.ID = 0
        retorno.OwnerID = ""
        retorno.ItemID = pstrItemID
        retorno.Titulo = ""
        retorno.NomeControle = ""
        retorno.TipoControle = ""
        retorno.Icone = ""
        retorno.ImagemControle = ""
        retorno.Categoria = ""

        Try
            objDA.ExecuteNonQuery(objDB, NewConnectedID)
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_N_CODIGO").Value) Then
                ' Convert.ToInt32 throws OverflowException for a BigInt outside the Int32 range,
                ' such as 3000000000. The Catch logs it, ID stays 0, and every field after this
                ' one keeps its default, because the reads stop at the exception.
                retorno.ID = Convert.ToInt32(objDB.Parameters("@OUT_MOD_N_CODIGO").Value)
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_OWNERID").Value) Then
                retorno.OwnerID = objDB.Parameters("@OUT_MOD_C_OWNERID").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_ITEMID").Value) Then
                ' This overwrites the requested id with the value returned by the procedure
                ' whenever that output is not NULL.
                retorno.ItemID = objDB.Parameters("@OUT_MOD_C_ITEMID").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_TITULO").Value) Then
                retorno.Titulo = objDB.Parameters("@OUT_MOD_C_TITULO").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_NOME_CONTROLE").Value) Then
                retorno.NomeControle = objDB.Parameters("@OUT_MOD_C_NOME_CONTROLE").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_TIPO_CONTROLE").Value) Then
                retorno.TipoControle = objDB.Parameters("@OUT_MOD_C_TIPO_CONTROLE").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_ICONE").Value) Then
                retorno.Icone = objDB.Parameters("@OUT_MOD_C_ICONE").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_IMAGEM_CONTROLE").Value) Then
                retorno.ImagemControle = objDB.Parameters("@OUT_MOD_C_IMAGEM_CONTROLE").Value.ToString
            End If
            If Not IsDBNull(objDB.Parameters("@OUT_MOD_C_CATEGORIA").Value) Then
                retorno.Categoria = objDB.Parameters("@OUT_MOD_C_CATEGORIA").Value.ToString()
            End If
        Catch sqlEx As Exception
            ' As elsewhere in this class, the failure is only logged, and the partly filled struct
            ' is still returned below.
            Monitoring.Events.Raise(Monitoring.EventTypes.Err, objDB.CommandText, sqlEx.ToString(), 105000, Nothing)
        Finally
            objDA.Close(NewConnectedID)

            objDA.Dispose()
        End Try

        ' The struct returned here is always non-empty in shape; check ID for 0 to detect a lookup
        ' that found nothing or failed.
        Return retorno

    End Function 'GetInfoItemID

End Class 'DLModulo
