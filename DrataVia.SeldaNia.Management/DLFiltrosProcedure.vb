' Manages the parameter settings of procedure-based reports and reads a stored procedure's
' parameters straight from the database catalog. The Add, delete and List methods follow one
' pattern: a stored procedure call on a per-call session, with errors logged through Events.Raise
' and a default returned. GetProcedureParams chooses a SQL Server or Oracle dialect through
' GetProcedureParamsCommands, which fills two query commands and returns a regex template. It then
' reads the parameter names and types, loads the procedure source through GetProcedureSource, and
' matches each parameter against the source to pull out its default value.
Imports DrataVia.Data
Imports DrataVia.ConnectionString
Imports DrataVia.DataAccess
Imports DrataVia.SeldaNia.Structs
Imports DrataVia.Monitoring
Imports DrataVia.DataAccess.Controls
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports System.Text

Public Class DLFiltrosProcedure
    ''' <summary>
    ''' Saves one parameter setting through REP_ADDFILTROSPROCEDURE. Id is sent as the owning code.
    ''' A null or DBNull scalar is skipped without an error event, so the method returns 0 while
    ''' still logging "OK". Only an exception logs an error.
    ''' </summary>
    Public Function Add(ByVal parconfFiltrosProcedure As ConfFiltrosProcedure) As Integer

        Const procName As String = "SeldaNia.Management.DLFiltrosProcedure.Add"

        Dim intIDReturn As Int32
        Dim daCmd As New DACommand("REP_ADDFILTROSPROCEDURE")

        daCmd.CommandType = CommandType.StoredProcedure

        daCmd.Parameters.Add(New DAParameter("@IN_FIP_N_MOI_N_CODIGO", DATypes.dbInteger))
        daCmd.Parameters("@IN_FIP_N_MOI_N_CODIGO").Value = parconfFiltrosProcedure.Id

        daCmd.Parameters.Add(New DAParameter("@IN_FIP_C_PARAMETRO", DATypes.dbVarchar, 50))
        daCmd.Parameters("@IN_FIP_C_PARAMETRO").Value = parconfFiltrosProcedure.Parametro

        daCmd.Parameters.Add(New DAParameter("@IN_FIP_C_PARAMETRO_VALOR", DATypes.dbVarchar, 100))
        daCmd.Parameters("@IN_FIP_C_PARAMETRO_VALOR").Value = parconfFiltrosProcedure.ParametroValor

        daCmd.Parameters.Add(New DAParameter("@IN_FIP_C_PARAMETRO_TIPO", DATypes.dbVarchar, 100))
        daCmd.Parameters("@IN_FIP_C_PARAMETRO_TIPO").Value = parconfFiltrosProcedure.ParametroTipo

        daCmd.Parameters.Add(New DAParameter("@IN_FIP_C_TITULO", DATypes.dbVarchar, 50))
        daCmd.Parameters("@IN_FIP_C_TITULO").Value = parconfFiltrosProcedure.Titulo

        daCmd.Parameters.Add(New DAParameter("@IN_FIP_B_FILTRO", DATypes.dbBit))
        daCmd.Parameters("@IN_FIP_B_FILTRO").Value = parconfFiltrosProcedure.Filtro

        daCmd.Parameters.Add(New DAParameter("@IN_FIP_B_NULO", DATypes.dbBit))
        daCmd.Parameters("@IN_FIP_B_NULO").Value = parconfFiltrosProcedure.ParametroNulo

        With New Data.DataAccess
            Dim connKey As String = .StartSession(Constantes.GetConnectionAlias)

            Try
                Dim scalarResult As Object = .ExecuteScalar(daCmd, connKey)
                If scalarResult IsNot Nothing AndAlso Not IsDBNull(scalarResult) Then
                    intIDReturn = Convert.ToInt32(scalarResult)
                End If
                Events.Raise(EventTypes.Info, daCmd.CommandText, "OK", EventCodes.DL, Nothing)
            Catch ex As Exception
                Events.Raise(EventTypes.Error_, procName, ex.ToString, EventCodes.DL, Nothing)
            Finally
                .Close(connKey)
                .Dispose()
            End Try
        End With
        Return intIDReturn
    End Function

    Public Function DelProcedureFiltro(ByVal parId As Integer) As Boolean
        Const procName As String = "SeldaNia.Management.DLFiltrosProcedure.Del"

        Dim daCmd As New DACommand("REP_DELFILTROSPROCEDURE")

        daCmd.CommandType = CommandType.StoredProcedure

        daCmd.Parameters.Add(New DAParameter("@IN_FIP_N_MOI_N_CODIGO", DATypes.dbInteger))
        daCmd.Parameters("@IN_FIP_N_MOI_N_CODIGO").Value = parId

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

        Events.Raise(EventTypes.Info, daCmd.CommandText, "Id = " & parId, EventCodes.DL, Nothing)

        Return ret
    End Function

    ''' <summary>
    ''' Deletes through REP_DELPROCEDURE_REPORTS using both the code and the procedure name. It
    ''' returns True unless the call throws.
    ''' </summary>
    Public Function DelProcedureReport(ByVal parId As Integer, ByVal pstrProcedure As String) As Boolean
        Const procName As String = "SeldaNia.Management.DLFiltrosProcedure.Del"

        Dim daCmd As New DACommand("REP_DELPROCEDURE_REPORTS")

        daCmd.CommandType = CommandType.StoredProcedure

        daCmd.Parameters.Add(New DAParameter("@IN_REP_N_MOI_N_CODIGO", DATypes.dbInteger))
        daCmd.Parameters("@IN_REP_N_MOI_N_CODIGO").Value = parId

        daCmd.Parameters.Add(New DAParameter("@IN_REP_C_PROCEDURE", DATypes.dbVarchar, 100))
        daCmd.Parameters("@IN_REP_C_PROCEDURE").Value = pstrProcedure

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

        Events.Raise(EventTypes.Info, daCmd.CommandText, "Id = " & parId, EventCodes.DL, Nothing)

        Return ret
    End Function

    ''' <summary>
    ''' Shared, so no instance is needed. On error it returns an empty DataTable rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function List(ByVal intID As Integer) As DataTable

        Const procName As String = "SeldaNia.Management.DLFiltrosProcedure.List"

        Dim daCmd As New DACommand("REP_LISTCONFFILTROS_PROCEDURE")

        daCmd.CommandType = CommandType.StoredProcedure

        daCmd.Parameters.Add(New DAParameter("@IN_FIP_N_MOI_N_CODIGO", DATypes.dbInteger))
        daCmd.Parameters("@IN_FIP_N_MOI_N_CODIGO").Value = intID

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

    ''' <summary>
    ''' Shared. Uses the caller's connection alias, not Constantes, because it inspects the database
    ''' that owns the procedure. It returns an empty array when the provider is not recognised, the
    ''' procedure has no parameters, or anything throws. A parameter whose default cannot be found
    ''' keeps String.Empty.
    ''' </summary>
    Public Shared Function GetProcedureParams(ByVal ConnectionAlias As String, ByVal ProcedureName As String) As ConfFiltrosProcedureParametros()

        Const procName As String = "SeldaNia.Management.DLFiltrosProcedure.GetProcedureParams"

        Dim connKey As String = Nothing
        Dim da As Data.DataAccess = Nothing
        Dim parametros As New List(Of ConfFiltrosProcedureParametros)

        Try

            da = New Data.DataAccess
            connKey = da.StartSession(ConnectionAlias)

            Dim paramsCmd = New DACommand
            Dim sourceCmd = New DACommand

            ' An empty pattern means the provider is neither SQL Server nor Oracle, or the command
            ' setup failed, so no query is run.
            Dim regexPattern = GetProcedureParamsCommands(ConnectionAlias, ProcedureName, paramsCmd, sourceCmd)

            If Not String.IsNullOrEmpty(regexPattern) Then

                'fill parameter name & types
                Using dr = da.ExecuteReader(paramsCmd, connKey)
                    If dr IsNot Nothing Then
                        Dim intNome = dr.GetOrdinal("param_name")
                        Dim intTipo = dr.GetOrdinal("param_type")
                        While dr.Read
                            ' Catalog rows with a null name or type are skipped. Oracle, for
                            ' example, lists a row with a null ARGUMENT_NAME for a function's
                            ' return value.
                            If Not dr.IsDBNull(intNome) AndAlso Not dr.IsDBNull(intTipo) Then
                                parametros.Add(New ConfFiltrosProcedureParametros With {.Parametro = dr.GetString(intNome),
                                                                                        .TipoParametro = dr.GetString(intTipo),
                                                                                        .ParametroDefault = String.Empty})
                            End If
                        End While
                    End If
                End Using

                'has params?
                If parametros.Any Then

                    'get source code extracted from data source engine
                    Dim sourceCode As String = Nothing
                    Using dr = da.ExecuteReader(sourceCmd, connKey)
                        sourceCode = GetProcedureSource(dr)
                    End Using

                    'fill param's default value
                    If Not String.IsNullOrEmpty(sourceCode) Then
                        For Each p In parametros

                            ' The placeholders are replaced with the raw name and type. For SQL
                            ' Server, "@Data" and "datetime" against the source "@Data datetime =
                            ' NULL," produce a match with group d equal to NULL.
                            Dim expr = regexPattern.Replace("{name}", p.Parametro).
                                                    Replace("{type}", p.TipoParametro)
                            Dim m = Regex.Match(sourceCode, expr)
                            If m.Success Then
                                ' Only the first match in the whole source is used for each
                                ' parameter.
                                p.ParametroDefault = m.Groups("d").Value
                            End If
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.Error_, procName, ex.ToString, EventCodes.DL, Nothing)
        Finally
            ' Closes only when a session was actually started. If StartSession threw, connKey is
            ' still Nothing and there is nothing to close.
            If da IsNot Nothing AndAlso Not String.IsNullOrEmpty(connKey) Then
                da.Close(connKey)
                da.Dispose()
            End If
        End Try

        Return parametros.ToArray
    End Function

    ''' <summary>
    ''' Concatenates column 0 of every row, one row per line, skipping nulls. Both dialects return
    ''' the source split across several rows in the order set by the query. A null reader gives an
    ''' empty string, which the caller treats as having no source.
    ''' </summary>
    Private Shared Function GetProcedureSource(ByVal dr As IDataReader) As String
        Dim texto As New StringBuilder
        If dr IsNot Nothing Then
            While dr.Read
                If Not dr.IsDBNull(0) Then
                    texto.AppendLine(dr.GetString(0))
                End If
            End While
        End If
        Return texto.ToString
    End Function

    ''' <summary>
    ''' Fills the two ByRef commands with catalog queries for the configured provider and returns
    ''' the matching regex template containing {name} and {type} placeholders. It returns Nothing
    ''' for an unknown provider or on any exception, and the caller then skips all queries.
    ''' </summary>
    Private Shared Function GetProcedureParamsCommands(ByVal connectionAlias As String, ByVal ProcedureName As String, ByRef paramCmd As DACommand, ByRef sourceCmd As DACommand) As String
        Dim result As String = Nothing
        Try
            ' Creates a command when the caller passed Nothing, so the check that follows always
            ' succeeds.
            paramCmd = If(paramCmd, New DACommand)
            sourceCmd = If(sourceCmd, New DACommand)

            If paramCmd IsNot Nothing AndAlso sourceCmd IsNot Nothing Then

                ' ConnectionStrings returns Nothing for an unknown alias. The resulting exception
                ' is caught below, which makes the method return Nothing.
                Dim provider = ConfigurationManager.ConnectionStrings(connectionAlias).ProviderName

                paramCmd.CommandType = CommandType.Text
                sourceCmd.CommandType = CommandType.Text

                paramCmd.Parameters.Add(New DAParameter("@PROCNAME", DATypes.dbVarchar) With {.Value = ProcedureName})
                sourceCmd.Parameters.Add(New DAParameter("@PROCNAME", DATypes.dbVarchar) With {.Value = ProcedureName})

                ' An empty provider name is treated as SQL Server.
                If String.IsNullOrEmpty(provider) OrElse provider.Equals("SQLSERVER", StringComparison.OrdinalIgnoreCase) Then
                    ' For a procedure's object ID, SYSCOLUMNS holds its parameters, and
                    ' SYSCOMMENTS holds its text in chunks ordered by colid.
                    paramCmd.CommandText = "SELECT name param_name, TYPE_NAME(xtype) param_type FROM SYSCOLUMNS WHERE ID = OBJECT_ID(@PROCNAME)"
                    sourceCmd.CommandText = "SELECT text proc_source FROM SYSCOMMENTS WHERE ID = OBJECT_ID(@PROCNAME) ORDER BY colid"
                    ' The optional "as" allows "@p AS int". The pattern [^@]*? stops the search
                    ' from running on into the next parameter. Group d takes a word or a quoted
                    ' literal, and the match then runs on to a comma, a closing parenthesis or AS.
                    result = "(?is){name}\s+(as\s+){0,1}{type}[^@]*?=\s*(?<d>(\w+|('.*?'))).*?(,|\)|AS)"

                ElseIf provider.ToUpperInvariant.Contains("ORACLE") Then
                    ' Doubling every single quote keeps the name inside the quoted SQL literal
                    ' that is built below.
                    Dim safeProcedureName As String = Replace(ProcedureName, "'", "''")
                    paramCmd.CommandText = "SELECT ARGUMENT_NAME AS param_name, DATA_TYPE AS param_type FROM USER_ARGUMENTS WHERE UPPER(OBJECT_NAME) = UPPER('" & safeProcedureName & "')"
                    sourceCmd.CommandText = "select text AS proc_source from user_source where upper(name) = upper('" & safeProcedureName & "') order by line"
                    ' For "p_status IN VARCHAR2 DEFAULT 'A'," with the name p_status and the type
                    ' VARCHAR2, the match passes " IN ", finds VARCHAR2, then DEFAULT, and group d
                    ' captures 'A' with its quotes. := is accepted as an alternative to DEFAULT.
                    result = "(?is){name}\s+[^,]*?{type}[^,]*?(default|:=)\s*(?<d>(\w+|('.*?'))).*?(,|\)|AS)"

                End If

            End If

        Catch ex As Exception
            ' Any setup failure becomes Nothing, which GetProcedureParams handles as returning no
            ' parameters.
            result = Nothing
        End Try

        Return result
    End Function

End Class
