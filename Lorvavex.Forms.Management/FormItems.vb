Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Monitoring

Public Class FormItems

    ''' <summary>
    ''' Maps each form code to its GUID for the given alias and user. It returns Nothing, not an
    ''' empty dictionary, when the query fails or gives no table, so callers must check for Nothing.
    ''' </summary>
    Public Shared Function GetFormItemsByUser(ByVal strApelido As String, UserID As Integer) As Dictionary(Of Integer, String)
        Dim cmm As New DACommand("frm_GetCodigoByUser") With {.CommandType = CommandType.StoredProcedure}

        cmm.Parameters.Add(New DAParameter("@IN_C_FORM_APELIDO", DATypes.VarChar, 30))
        cmm.Parameters("@IN_C_FORM_APELIDO").Value = strApelido
        cmm.Parameters.Add(New DAParameter("@IN_N_USU_N_CODIGO", DATypes.Integer))
        cmm.Parameters("@IN_N_USU_N_CODIGO").Value = UserID
        Try
            Dim dtCodigosForm As DataTable = DAContext.ExecuteDataTable("SelbeRa", cmm, "")
            If dtCodigosForm IsNot Nothing Then
                Dim NovoDicionario As New Dictionary(Of Integer, String)
                'codigos dos formularios
                For Each dr As DataRow In dtCodigosForm.Rows
                    Dim intCodigoAutomatico As Object = dr.Item("CodigoAutomatico")
                    Dim strGUID As Object = dr.Item("GUID")
                    ' Rows with a null code, a null GUID or a non-numeric code are skipped, so one
                    ' bad row does not fail the whole load.
                    If Not IsDBNull(intCodigoAutomatico) AndAlso Not IsDBNull(strGUID) AndAlso IsNumeric(intCodigoAutomatico) Then
                        ' When a code repeats, the GUID from its first row is kept and later rows
                        ' are ignored instead of throwing.
                        If Not NovoDicionario.ContainsKey(CInt(intCodigoAutomatico)) Then
                            NovoDicionario.Add(CInt(intCodigoAutomatico), CStr(strGUID))
                        End If
                    End If
                Next
                Return NovoDicionario
            End If
        Catch ex As Exception
            ' The error is logged twice: first the exception, then the alias that was being looked
            ' up.
            Events.Raise(EventTypes.Error, cmm.CommandText, ex.ToString, CType(105000, EventCodes), Nothing)
            Events.Raise(EventTypes.Error, cmm.CommandText, $"FormName: {strApelido}", CType(105000, EventCodes), Nothing)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Identifica se o apelido informado já existe como formulário ou como objeto no banco de dados
    ''' </summary>
    ''' <param name="pstrApelido"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function ExisteApelido(ByVal pstrApelido As String) As Boolean
        ' An alias counts as taken when a form already uses it, or else when any database object
        ' has that name. If the database check fails the error is passed on to the caller.
        If FormManagement.GetByAlias(pstrApelido) IsNot Nothing Then
            Return True
        Else
            Return ExisteDBObject(pstrApelido)
        End If
    End Function

    ''' <summary>
    ''' Identifica se o objeto informado já existe no banco de dados
    ''' </summary>
    ''' <param name="objName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function ExisteDBObject(ByVal objName As String) As Boolean
        Dim cmm As New DACommand("frm_ExisteApelido") With {.CommandType = CommandType.StoredProcedure}

        cmm.Parameters.Add(New DAParameter("@IN_C_APELIDO", DATypes.VarChar, 100))
        cmm.Parameters("@IN_C_APELIDO").Value = objName
        Try
            ' Any nonzero result from the procedure means the object exists and 0 means it does
            ' not. Any error is logged and passed on to the caller.
            Return Convert.ToBoolean(CInt(DAContext.ExecuteScalar("SelbeRa", cmm, "")))
        Catch ex As Exception
            Events.Raise(EventTypes.Error, cmm.CommandText, ex.ToString, CType(105000, EventCodes), Nothing)
            Events.Raise(EventTypes.Error, cmm.CommandText, $"ObjectName:{objName}", CType(105000, EventCodes), Nothing)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Identifica se a tabela informada já existe no banco de dados
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ExisteTabela(tableName As String) As Boolean
        Return DataTools.TableExists(tableName)
    End Function

    ''' <summary>
    ''' Identifica se a coluna informada já existe na tabela no banco de dados
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <param name="columnName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ExisteCampo(tableName As String, columnName As String) As Boolean
        Dim cmm As New DACommand("frm_ExisteCampo") With {.CommandType = CommandType.StoredProcedure}

        cmm.CommandType = CommandType.StoredProcedure
        cmm.Parameters.Add(New DAParameter("@IN_C_APELIDO", DATypes.VarChar, 100))
        cmm.Parameters("@IN_C_APELIDO").Value = tableName
        cmm.Parameters.Add(New DAParameter("@IN_C_COLUNA", DATypes.VarChar, 100))
        cmm.Parameters("@IN_C_COLUNA").Value = columnName
        Try
            ' Any nonzero result means the column exists, as with objects. An error is logged and
            ' reported as False.
            Return Convert.ToBoolean(CInt(DAContext.ExecuteScalar("SelbeRa", cmm, "")))
        Catch ex As Exception
            Events.Raise(EventTypes.Error, cmm.CommandText, ex.ToString, CType(105000, EventCodes), Nothing)
            Events.Raise(EventTypes.Error, cmm.CommandText, $"FormName:{tableName}", CType(105000, EventCodes), Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Carrega informações a partir de um apelido
    ''' </summary>
    ''' <param name="pstrApelido"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ListCampos(ByVal pstrApelido As String) As IEnumerable(Of Structs.FormFieldInfo)
        Dim cmm As New DACommand("frm_ListCampos") With {.CommandType = CommandType.StoredProcedure}

        cmm.Parameters.Add(New DAParameter("@IN_C_APELIDO", DATypes.VarChar, 30))
        cmm.Parameters("@IN_C_APELIDO").Value = pstrApelido

        Try
            Dim dtCampos As DataTable = DAContext.ExecuteDataTable("SelbeRa", cmm, "")
            If dtCampos IsNot Nothing Then
                Dim list As New List(Of Structs.FormFieldInfo)
                ' Rows without COLUMNNAME are skipped. A missing type becomes "nVarChar", and a
                ' missing size or precision becomes 0, so callers never see a null in these
                ' fields.
                For Each dr As DataRow In dtCampos.Rows
                    If Not IsDBNull(dr("COLUMNNAME")) Then
                        Dim field As New Structs.FormFieldInfo With {.FieldName = CStr(dr("COLUMNNAME"))}
                        If Not IsDBNull(dr("DBTYPE")) Then
                            field.FieldType = CStr(dr("DBTYPE"))
                        Else
                            field.FieldType = "nVarChar"
                        End If
                        If Not IsDBNull(dr("SIZE")) Then
                            field.FieldSize = CInt(dr("SIZE"))
                        Else
                            field.FieldSize = 0
                        End If
                        If Not IsDBNull(dr("PRECISION")) Then
                            field.Precision = CInt(dr("PRECISION"))
                        Else
                            field.Precision = 0
                        End If

                        list.Add(field)
                    End If
                Next
                Return list
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.Error, cmm.CommandText, ex.ToString, CType(105000, EventCodes), Nothing)
            Events.Raise(EventTypes.Error, cmm.CommandText, $"FormName: {pstrApelido}", CType(105000, EventCodes), Nothing)
        End Try
        ' Reached on error or when no table comes back, so the caller gets Nothing rather than an
        ' empty list.
        Return Nothing
    End Function

    ''' <summary>
    ''' Exclui a tabela informada
    ''' </summary>
    ''' <param name="pstrApelido">Nome da tabela</param>
    ''' <returns>Retorna falso caso haja alguma exceção no comando SQL</returns>
    Public Shared Function ExcluirTabela(ByVal pstrApelido As String) As Boolean
        Dim cmm As New DACommand("frm_DropTable") With {.CommandType = CommandType.StoredProcedure}

        cmm.Parameters.Add(New DAParameter("@IN_C_APELIDO", DATypes.VarChar, 100))
        cmm.Parameters("@IN_C_APELIDO").Value = pstrApelido

        Dim output As Boolean = False
        Try
            ' The procedure's result is ignored. Success only means no exception was raised.
            DAContext.ExecuteScalar("SelbeRa", cmm, "")
            output = True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, cmm.CommandText, ex.ToString, CType(105000, EventCodes), Nothing)
            Events.Raise(EventTypes.Error, cmm.CommandText, $"FormName: {pstrApelido}", CType(105000, EventCodes), Nothing)
            output = False
        End Try

        ' This info entry with the table name and current user is written whether the drop
        ' succeeded or failed, so the log entry alone does not show the outcome.
        Events.Raise(EventTypes.LogInfo, cmm.CommandText, $"TableName={pstrApelido} / Userid={DataTools.CurrentUserId()}", CType(105000, EventCodes), Nothing)
        Return output
    End Function

    Public Shared Function ExecutaScript(strScript As String) As Boolean
        Try
            ' The script text runs exactly as passed, as one command with no parameters. The
            ' caller is responsible for its content.
            Dim cmm As New DACommand() With {
                .CommandText = strScript,
                .CommandType = CommandType.Text
            }
            DAContext.ExecuteNonQuery("SelbeRa", cmm, "")
            Return True
        Catch ex As Exception
            Events.Raise(CType(6, EventTypes), "Forms.DBScriptExecution", ex.ToString, CType(111000, EventCodes), Nothing)
        End Try
        ' Nothing converts to False for a Boolean return, so a failed script gives False after the
        ' error is logged.
        Return Nothing
    End Function

End Class
