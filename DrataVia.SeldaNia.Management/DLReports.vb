' Reads, saves and deletes report configurations through the rep_ stored procedures, and runs ad
' hoc SQL, arbitrary procedures and catalog queries for the report screens. Each method builds one
' DACommand, opens its own session on a new DrataVia.Data.DataAccess, runs it, and closes the
' session in Finally, so no state is shared between calls and no call order is required. Most
' methods log failures through Events.Raise and return a default value instead of throwing;
' ExecutaProcedure is the only one that rethrows. Atualiza writes and GetInfo reads the same set
' of report fields through mirrored input and output parameters, so a new field has to be added to
' both.
Imports DrataVia.Data
Imports DrataVia.Library
Imports DrataVia.DataAccess
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports DrataVia.Monitoring
Imports DrataVia.SeldaNia.Structs
Imports DrataVia.ConnectionString
Imports DrataVia.Properties
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Providers

''' <summary>
''' Holds no fields; every instance method can be called on a fresh instance with the same result.
''' </summary>
Public Class DLReports


    ''' <summary>
    ''' Runs pstrSQL verbatim as a text command against the configured connection alias and returns
    ''' the first result as a DataTable.
    ''' </summary>
    Public Function ListRespostaRelatorio(pstrSQL As String) As DataTable
        Dim dac As New DACommand(pstrSQL)
        Dim da As New DrataVia.Data.DataAccess
        Dim strSession As String = da.StartSession(Constantes.GetConnectionAlias)
        dac.CommandType = CommandType.Text
        ' Created before the Try so the method never returns Nothing; after a logged failure the
        ' caller gets this empty table, which looks the same as a query with no rows.
        Dim dttResposta As New DataTable
        Try
            dttResposta = da.ExecuteDataTable(dac, strSession)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "SeldaNia.Management.DLReports.ListRespostaRelatorio", ex.ToString(), EventCodes.Form_DLForms_Execute_Procs, Nothing)
        Finally
            da.Close(strSession)
            da.Dispose()
        End Try
        Return dttResposta

    End Function

    ''' <summary>
    ''' Saves every confReports field through rep_AtualizaReports and returns the report key. On an
    ''' exception the implicit result variable is never assigned, so the function returns 0. For
    ''' example, MoiNCodigo 15 returns 15 on success and 0 on failure.
    ''' </summary>
    Public Function Atualiza(parconfReports As DrataVia.SeldaNia.Structs.confReports, Optional ByVal execId As Integer = -1) As Integer

        Dim dac As New DACommand("rep_AtualizaReports")
        dac.CommandType = CommandType.StoredProcedure
        ' The report key goes in as @IN_REC_ID, while GetInfo sends the same key as
        ' @IN_REP_N_MOI_N_CODIGO.
        dac.Parameters.Add(New DAParameter("@IN_REC_ID", DATypes.Int))
        dac.Parameters("@IN_REC_ID").Value = parconfReports.MoiNCodigo
        dac.Parameters.Add(New DAParameter("@IN_REP_N_FOR_N_CODIGO", DATypes.Int))
        dac.Parameters("@IN_REP_N_FOR_N_CODIGO").Value = parconfReports.ForNCodigo
        dac.Parameters.Add(New DAParameter("@IN_REP_C_TITULO", DATypes.AnsiString, 200))
        dac.Parameters("@IN_REP_C_TITULO").Value = parconfReports.Titulo
        dac.Parameters.Add(New DAParameter("@IN_REP_N_PAGECOUNT", DATypes.Int))
        dac.Parameters("@IN_REP_N_PAGECOUNT").Value = parconfReports.Pagecount
        ' The types and sizes declared here match the output parameters in GetInfo; change both
        ' together so values round-trip at the same width.
        dac.Parameters.Add(New DAParameter("@IN_REP_N_TIPO", DATypes.AnsiStringFixedLength, 2))
        dac.Parameters("@IN_REP_N_TIPO").Value = parconfReports.Tipo
        dac.Parameters.Add(New DAParameter("@IN_REP_C_PARAMETROS", DATypes.AnsiStringFixedLength, 2000))
        dac.Parameters("@IN_REP_C_PARAMETROS").Value = parconfReports.Parametros
        dac.Parameters.Add(New DAParameter("@IN_REP_C_PROCEDURE", DATypes.AnsiStringFixedLength, 200))
        dac.Parameters("@IN_REP_C_PROCEDURE").Value = parconfReports.Procedure
        dac.Parameters.Add(New DAParameter("@IN_REP_C_CONNECTION", DATypes.AnsiStringFixedLength, 400))
        dac.Parameters("@IN_REP_C_CONNECTION").Value = parconfReports.Connection
        dac.Parameters.Add(New DAParameter("@IN_REP_C_LISTAEDICAO", DATypes.AnsiStringFixedLength, 200))
        dac.Parameters("@IN_REP_C_LISTAEDICAO").Value = parconfReports.Listaedicao
        dac.Parameters.Add(New DAParameter("@IN_REP_C_LISTAEXCLUSAO", DATypes.AnsiStringFixedLength, 200))
        dac.Parameters("@IN_REP_C_LISTAEXCLUSAO").Value = parconfReports.ListaExclusao
        dac.Parameters.Add(New DAParameter("@IN_REP_C_TITULOGRAFICO", DATypes.AnsiString, 100))
        dac.Parameters("@IN_REP_C_TITULOGRAFICO").Value = parconfReports.TituloGrafico
        dac.Parameters.Add(New DAParameter("@IN_REP_N_VISUALIZACAOG", DATypes.Int))
        dac.Parameters("@IN_REP_N_VISUALIZACAOG").Value = parconfReports.VisualizacaoGrafico
        dac.Parameters.Add(New DAParameter("@IN_REP_N_LARGURAGRAFICO", DATypes.Int))
        dac.Parameters("@IN_REP_N_LARGURAGRAFICO").Value = parconfReports.LarguraGrafico
        dac.Parameters.Add(New DAParameter("@IN_REP_N_ALTURAGRAFICO", DATypes.Int))
        dac.Parameters("@IN_REP_N_ALTURAGRAFICO").Value = parconfReports.AlturaGrafico
        dac.Parameters.Add(New DAParameter("@IN_REP_B_MOSTRARVALORESG", DATypes.Boolean))
        dac.Parameters("@IN_REP_B_MOSTRARVALORESG").Value = parconfReports.MostraValoresGrafico
        dac.Parameters.Add(New DAParameter("@IN_REP_C_CAMPONOMEGRAFICO", DATypes.AnsiStringFixedLength, 200))
        dac.Parameters("@IN_REP_C_CAMPONOMEGRAFICO").Value = parconfReports.CampoNomeGrafico
        dac.Parameters.Add(New DAParameter("@IN_REP_C_CAMPOVALORGRAFICO", DATypes.AnsiStringFixedLength, 200))
        dac.Parameters("@IN_REP_C_CAMPOVALORGRAFICO").Value = parconfReports.CampoValorGrafico
        ' Sent as Int despite the _C_ in the name; the declared type, not the name, has to agree
        ' with the procedure, and GetInfo reads it back as Int as well.
        dac.Parameters.Add(New DAParameter("@IN_REP_C_POSICAOLEGENDAG", DATypes.Int))
        dac.Parameters("@IN_REP_C_POSICAOLEGENDAG").Value = parconfReports.PosicaoLegendaGrafico
        dac.Parameters.Add(New DAParameter("@IN_REP_C_FUNCAOAGRUPAMENTOG", DATypes.Int))
        dac.Parameters("@IN_REP_C_FUNCAOAGRUPAMENTOG").Value = parconfReports.FuncaoAgrupamentoGrafico
        dac.Parameters.Add(New DAParameter("@IN_REP_C_CAMPOAGRUPAMENTO", DATypes.AnsiStringFixedLength, 300))
        dac.Parameters("@IN_REP_C_CAMPOAGRUPAMENTO").Value = parconfReports.CampoAgrupamento
        dac.Parameters.Add(New DAParameter("@IN_REP_B_VISUALIZAGRAFICO", DATypes.Boolean))
        dac.Parameters("@IN_REP_B_VISUALIZAGRAFICO").Value = parconfReports.ExibeGrafico

        Dim da As New DrataVia.Data.DataAccess
        Dim strSession As String = da.StartSession(Constantes.GetConnectionAlias)

        Try

            da.ExecuteNonQuery(dac, strSession)

            ' Reached only after ExecuteNonQuery returns without throwing, which is what separates
            ' the success value from the 0 default.
            Atualiza = parconfReports.MoiNCodigo
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "SeldaNia.Management.DLReports.Atualiza", ex.ToString(), EventCodes.Form_DLForms_Execute_Procs, Nothing)
        Finally
            da.Close(strSession)
            da.Dispose()
        End Try

        ' Monitoração
        Events.Raise(EventTypes.Information, dac.CommandText, "OK", EventCodes.Form_DLForms_Execute_Procs, Nothing)

    End Function

    Public Sub DelRegistroForm(pstrTabela As String, pstrCodAuto As String, pintCodID As Integer, execId As Integer)

        ' The procedure name is built by plain concatenation, so a procedure named fd_Del_
        ' followed by the table name must exist on the aliased connection.
        Dim strProcName As String = String.Format("{0}{1}", "fd_Del_", pstrTabela)
        ' The key column name becomes the parameter name, with "@" prepended.
        Dim strParamNameID As String = String.Format("@{0}", pstrCodAuto)

        ' criar o comando para DA
        Dim dac As New DACommand(strProcName)
        dac.CommandType = CommandType.StoredProcedure

        Dim objConnection As New Connection(Constantes.GetConnectionAlias)

        ' Criar os parametros 
        dac.Parameters.Add(New DAParameter(strParamNameID, DATypes.Int))
        dac.Parameters(strParamNameID).Value = pintCodID

        'Executar o comando
        Dim da As New DrataVia.Data.DataAccess
        Dim strSession As String = da.StartSession(Constantes.GetConnectionAlias)
        Try
            da.ExecuteNonQuery(dac, strSession)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "SeldaNia.Management.DLReports.DelRegistroForm", ex.ToString(), EventCodes.Form_DLForms_Execute_Procs, Nothing)
        Finally
            da.Close(strSession)
            da.Dispose()
        End Try

        ' Monitoração
        Events.Raise(EventTypes.Information, dac.CommandText, "OK", EventCodes.Form_DLForms_Execute_Procs, Nothing)

    End Sub

    ''' <summary>
    ''' Calls rep_UpdOrdemCampoRelatorio to change a field's position in a report. It returns True
    ''' only when the call completes without an exception, and False with an error event otherwise.
    ''' </summary>
    Public Function AlteraOrdem(pintRepCod As Integer, pstrAlias As String, pintForID As Integer, pstrCampoAlterar As String) As Boolean
        Dim dac As DACommand = New DACommand("rep_UpdOrdemCampoRelatorio")
        dac.CommandType = CommandType.StoredProcedure
        dac.Parameters.Add(New DAParameter("@IN_CAM_N_REP_N_CODIGO", DATypes.Int))
        dac.Parameters("@IN_CAM_N_REP_N_CODIGO").Value = pintRepCod
        dac.Parameters.Add(New DAParameter("@IN_ALIAS", DATypes.AnsiString, 100))
        dac.Parameters("@IN_ALIAS").Value = pstrAlias
        dac.Parameters.Add(New DAParameter("@IN_FOR_ID", DATypes.Int))
        dac.Parameters("@IN_FOR_ID").Value = pintForID
        dac.Parameters.Add(New DAParameter("@CAM_C_ALTERAR", DATypes.AnsiString, 100))
        dac.Parameters("@CAM_C_ALTERAR").Value = pstrCampoAlterar

        ' Starts as False so that any path through the Catch reports failure.
        Dim blnReturn As Boolean = False
        Dim da As New DrataVia.Data.DataAccess
        Dim strSession As String = da.StartSession(Constantes.GetConnectionAlias)

        Try

            da.ExecuteNonQuery(dac, strSession)
            blnReturn = True

        Catch ex As Exception
            Events.Raise(EventTypes.Error, "SeldaNia.Management.DLReports.AlteraOrdem", ex.ToString(), EventCodes.Form_DLForms_Execute_Procs, Nothing)

        Finally
            da.Close(strSession)
            da.Dispose()
        End Try

        ' Monitoração
        Events.Raise(EventTypes.Information, dac.CommandText, "OK", EventCodes.Form_DLForms_Execute_Procs, Nothing)

        Return blnReturn

    End Function


    ''' <summary>
    ''' Loads one report configuration by key through a single call to rep_GetReports with one input
    ''' and twenty output parameters, copying each non-null output into a new confReports.
    ''' </summary>
    Public Function GetInfo(ByVal parMoiNCodigo As Integer) As DrataVia.SeldaNia.Structs.confReports
        Dim dac As New DACommand("rep_GetReports")
        dac.CommandType = CommandType.StoredProcedure
        dac.Parameters.Add(New DAParameter("@IN_REP_N_MOI_N_CODIGO", DATypes.Int))
        dac.Parameters("@IN_REP_N_MOI_N_CODIGO").Value = parMoiNCodigo
        dac.Parameters.Add(New DAParameter("@OUT_REP_N_FOR_N_CODIGO", DATypes.Int))
        dac.Parameters("@OUT_REP_N_FOR_N_CODIGO").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_C_TITULO", DATypes.AnsiString, 200))
        dac.Parameters("@OUT_REP_C_TITULO").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_N_PAGECOUNT", DATypes.Int))
        dac.Parameters("@OUT_REP_N_PAGECOUNT").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_N_TIPO", DATypes.AnsiStringFixedLength, 2))
        dac.Parameters("@OUT_REP_N_TIPO").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_C_PARAMETROS", DATypes.AnsiStringFixedLength, 2000))
        dac.Parameters("@OUT_REP_C_PARAMETROS").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_C_PROCEDURE", DATypes.AnsiStringFixedLength, 200))
        dac.Parameters("@OUT_REP_C_PROCEDURE").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_C_CONNECTION", DATypes.AnsiStringFixedLength, 400))
        dac.Parameters("@OUT_REP_C_CONNECTION").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_C_LISTAEDICAO", DATypes.AnsiStringFixedLength, 200))
        dac.Parameters("@OUT_REP_C_LISTAEDICAO").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_C_LISTAEXCLUSAO", DATypes.AnsiStringFixedLength, 200))
        dac.Parameters("@OUT_REP_C_LISTAEXCLUSAO").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_C_TITULOGRAFICO", DATypes.AnsiString, 100))
        dac.Parameters("@OUT_REP_C_TITULOGRAFICO").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_N_VISUALIZACAOG", DATypes.Int))
        dac.Parameters("@OUT_REP_N_VISUALIZACAOG").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_N_LARGURAGRAFICO", DATypes.Int))
        dac.Parameters("@OUT_REP_N_LARGURAGRAFICO").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_N_ALTURAGRAFICO", DATypes.Int))
        dac.Parameters("@OUT_REP_N_ALTURAGRAFICO").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_B_MOSTRARVALORESG", DATypes.Boolean))
        dac.Parameters("@OUT_REP_B_MOSTRARVALORESG").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_C_CAMPONOMEGRAFICO", DATypes.AnsiStringFixedLength, 200))
        dac.Parameters("@OUT_REP_C_CAMPONOMEGRAFICO").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_C_CAMPOVALORGRAFICO", DATypes.AnsiStringFixedLength, 200))
        dac.Parameters("@OUT_REP_C_CAMPOVALORGRAFICO").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_C_POSICAOLEGENDAG", DATypes.Int))
        dac.Parameters("@OUT_REP_C_POSICAOLEGENDAG").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_C_FUNCAOAGRUPAMENTOG", DATypes.Int))
        dac.Parameters("@OUT_REP_C_FUNCAOAGRUPAMENTOG").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_C_CAMPOAGRUPAMENTO", DATypes.AnsiStringFixedLength, 300))
        dac.Parameters("@OUT_REP_C_CAMPOAGRUPAMENTO").Direction = ParameterDirection.Output
        dac.Parameters.Add(New DAParameter("@OUT_REP_B_VISUALIZAGRAFICO", DATypes.Boolean))
        dac.Parameters("@OUT_REP_B_VISUALIZAGRAFICO").Direction = ParameterDirection.Output

        ' The key and the first nine fields are preset to 0 or "", so a null output or a failed
        ' call leaves them as these defaults rather than Nothing. The chart fields are not preset
        ' and keep whatever a new confReports holds.
        Dim retorno As New confReports()
        Dim da As New DrataVia.Data.DataAccess
        Dim strSession As String = da.StartSession(Constantes.GetConnectionAlias)
        retorno.MoiNCodigo = parMoiNCodigo
        retorno.ForNCodigo = 0
        retorno.Titulo = ""
        retorno.Pagecount = 0
        retorno.Tipo = ""
        retorno.Parametros = ""
        retorno.Procedure = ""
        retorno.Connection = ""
        retorno.Listaedicao = ""
        retorno.ListaExclusao = ""

        Try
            ' After a logged failure the Try is left here, and the partly filled result is still
            ' returned below.
            da.ExecuteNonQuery(dac, strSession)

            ' Each output is copied only when it is not DBNull. The assignment from Object relies
            ' on implicit conversion, which requires Option Strict Off.
            If Not IsDBNull(dac.Parameters("@OUT_REP_N_FOR_N_CODIGO").Value) Then
                retorno.ForNCodigo = dac.Parameters("@OUT_REP_N_FOR_N_CODIGO").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_C_TITULO").Value) Then
                retorno.Titulo = dac.Parameters("@OUT_REP_C_TITULO").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_N_PAGECOUNT").Value) Then
                retorno.Pagecount = dac.Parameters("@OUT_REP_N_PAGECOUNT").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_N_TIPO").Value) Then
                retorno.Tipo = dac.Parameters("@OUT_REP_N_TIPO").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_C_PARAMETROS").Value) Then
                retorno.Parametros = dac.Parameters("@OUT_REP_C_PARAMETROS").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_C_PROCEDURE").Value) Then
                retorno.Procedure = dac.Parameters("@OUT_REP_C_PROCEDURE").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_C_CONNECTION").Value) Then
                retorno.Connection = dac.Parameters("@OUT_REP_C_CONNECTION").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_C_LISTAEDICAO").Value) Then
                retorno.Listaedicao = dac.Parameters("@OUT_REP_C_LISTAEDICAO").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_C_LISTAEXCLUSAO").Value) Then
                retorno.ListaExclusao = dac.Parameters("@OUT_REP_C_LISTAEXCLUSAO").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_C_TITULOGRAFICO").Value) Then
                retorno.TituloGrafico = dac.Parameters("@OUT_REP_C_TITULOGRAFICO").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_N_VISUALIZACAOG").Value) Then
                retorno.VisualizacaoGrafico = dac.Parameters("@OUT_REP_N_VISUALIZACAOG").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_N_LARGURAGRAFICO").Value) Then
                retorno.LarguraGrafico = dac.Parameters("@OUT_REP_N_LARGURAGRAFICO").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_N_ALTURAGRAFICO").Value) Then
                retorno.AlturaGrafico = dac.Parameters("@OUT_REP_N_ALTURAGRAFICO").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_B_MOSTRARVALORESG").Value) Then
                retorno.MostraValoresGrafico = dac.Parameters("@OUT_REP_B_MOSTRARVALORESG").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_C_CAMPOVALORGRAFICO").Value) Then
                retorno.CampoValorGrafico = dac.Parameters("@OUT_REP_C_CAMPOVALORGRAFICO").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_C_CAMPONOMEGRAFICO").Value) Then
                retorno.CampoNomeGrafico = dac.Parameters("@OUT_REP_C_CAMPONOMEGRAFICO").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_C_POSICAOLEGENDAG").Value) Then
                retorno.PosicaoLegendaGrafico = dac.Parameters("@OUT_REP_C_POSICAOLEGENDAG").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_C_FUNCAOAGRUPAMENTOG").Value) Then
                retorno.FuncaoAgrupamentoGrafico = dac.Parameters("@OUT_REP_C_FUNCAOAGRUPAMENTOG").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_C_CAMPOAGRUPAMENTO").Value) Then
                retorno.CampoAgrupamento = dac.Parameters("@OUT_REP_C_CAMPOAGRUPAMENTO").Value
            End If
            If Not IsDBNull(dac.Parameters("@OUT_REP_B_VISUALIZAGRAFICO").Value) Then
                retorno.ExibeGrafico = dac.Parameters("@OUT_REP_B_VISUALIZAGRAFICO").Value
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.Error, "SeldaNia.Management.DLReports.GetInfo", ex.ToString(), EventCodes.Form_DLForms_Execute_Procs, Nothing)

        Finally
            da.Close(strSession)
            da.Dispose()

        End Try

        Return retorno

    End Function

    ''' <summary>
    ''' Runs any stored procedure with positional, comma-separated values and returns all of its
    ''' result sets. Parameter names and types come from the database's metadata for the procedure.
    ''' A failed metadata lookup gives Nothing, and an execution failure is logged and rethrown.
    ''' </summary>
    Public Shared Function ExecutaProcedure(ByVal strProcedure As String, ByVal strParams As String, ByVal strConnectionString As String) As DataSet

        Dim dac As New DACommand(strProcedure)
        dac.CommandType = CommandType.StoredProcedure
        Dim da As New DrataVia.Data.DataAccess

        ' In VB a Nothing string also equals "", so both an empty and a missing connection string
        ' fall back to the default connection.
        If strConnectionString = "" Then
            strConnectionString = DrataVia.ConnectionString.Connection.GetDefaultCnString()
        End If

        ' The session here is opened with the connection string itself, whereas the other methods
        ' use the configured alias.
        Dim strSession As String = da.StartSession(strConnectionString)
        Dim dsRetornaDados As New DataSet

        Try

            Dim objProcedureParams As List(Of DataAccess.Controls.ProcedureParams) = Nothing

            Try
                ' Errors from the metadata lookup are swallowed here and show up only as the
                ' Nothing check below.
                objProcedureParams = DataAccess.DAContext.GetProcedureParams(strConnectionString, strProcedure)
            Catch ex As Exception
            End Try

            If objProcedureParams Is Nothing Then
                Events.Raise(EventTypes.Error,
                             "SeldaNia.Management.DLReports.ExecutaProcedure",
                             String.Format("The parameters form the procedure {0} could not be recovered!", strProcedure),
                             EventCodes.Form_DLForms_Execute_Procs, Nothing)
                ' Returns Nothing rather than an empty DataSet; the Finally block still closes the
                ' session.
                Return Nothing
            End If

            ' Preenchendo os parametros
            If objProcedureParams.Count > 0 Then

                ' The nth comma-separated value goes to the nth procedure parameter. For
                ' parameters @a, @b and @c, the string "1, null, data" sends @a = "1", leaves out
                ' @b, and sends @c as today's short date. A value with no matching parameter makes
                ' the indexer throw, which is logged and rethrown below. When the procedure has no
                ' parameters, strParams is never read.
                For cont As Integer = 0 To strParams.Split(Chr(44)).Length - 1
                    Dim str As String = strParams.Split(Chr(44))(cont).Trim

                    ' Substituindo os Contextos
                    If str.Trim.IndexOf("%%") > -1 Then
                        ' Only values containing "%%" are handed to ReplaceContextStrs.
                        str = DrataVia.Library.Context.ReplaceContextStrs(str)
                    End If

                    ' Every standalone word "data", in any case, becomes today's short date
                    ' in the current culture. "Data" becomes the date, and "metadata" is
                    ' kept as it is.
                    str = Regex.Replace(str, "\bdata\b", Date.Now.ToShortDateString, RegexOptions.IgnoreCase)
                    ' "null" in any case, an empty value (VB treats Nothing as "") and "''" are
                    ' not sent at all. The index still advances, so the following values keep
                    ' their positions.
                    If Not String.Equals(str, "null", StringComparison.OrdinalIgnoreCase) AndAlso str <> Nothing AndAlso str <> "''" Then
                        ' Every value is sent as a string, with the metadata type and a fixed size
                        ' of 9999.
                        dac.Parameters.Add(New DAParameter(objProcedureParams(cont).ParamName, objProcedureParams(cont).ParamType, 9999))
                        dac.Parameters(objProcedureParams(cont).ParamName).Value = str
                    End If
                Next

            End If

            ' Runs even when every value was skipped, in which case the procedure is called with
            ' no parameters.
            dsRetornaDados = da.ExecuteDataSet(dac, strSession)

        Catch ex As Exception
            Events.Raise(EventTypes.Error, "SeldaNia.Management.DLReports.ExecutaProcedure", ex.ToString(), EventCodes.Form_DLForms_Execute_Procs, Nothing)
            ' Unlike the rest of the class, the exception propagates to the caller after it is
            ' logged.
            Throw
        Finally
            da.Close(strSession)
            da.Dispose()

        End Try

        Return dsRetornaDados

    End Function

    ''' <summary>
    ''' Lists stored procedure names from the database given by strBanco, which serves both to build
    ''' the Connection and to open the session. Failures are logged, and the list gathered so far is
    ''' returned.
    ''' </summary>
    Public Function LisaProceduresBanco(ByVal strBanco As String) As List(Of String)

        ' The default catalog query for non-Oracle providers reads procedures (TYPE 'P') from
        ' SYSOBJECTS, sorted by name.
        Dim strSQL As String = "SELECT NAME FROM SYSOBJECTS WHERE TYPE = 'P' AND CATEGORY = 0 ORDER BY NAME"

        ' Verificando o Provider
        Dim objConnection As New Connection(strBanco)
        ' Each of the three Oracle provider types switches to USER_PROCEDURES, which is not
        ' sorted.
        If objConnection.ProviderType = ConnectionStringProvider.ProviderTypes.Oracle_NET OrElse
           objConnection.ProviderType = ConnectionStringProvider.ProviderTypes.Oracle_OLE_DB OrElse
           objConnection.ProviderType = ConnectionStringProvider.ProviderTypes.Oracle_MS Then

            strSQL = "SELECT OBJECT_NAME FROM USER_PROCEDURES WHERE UPPER(OBJECT_TYPE) = 'PROCEDURE'"

        End If

        Dim listaProcedures As New List(Of String)
        ' When the connection string is blank, an empty list is returned before any session is
        ' opened.
        If objConnection.ConnectionString.Trim = String.Empty Then
            Return listaProcedures
        End If

        Dim dacCommand As New DataAccess.Controls.DACommand(strSQL)
        dacCommand.CommandType = CommandType.Text

        Dim da As New DrataVia.Data.DataAccess
        Dim strSession As String = da.StartSession(strBanco)
        Dim dsReturns As New DataSet()

        Try

            dsReturns = da.ExecuteDataSet(dacCommand, strSession)

            ' Both checks keep an empty DataSet or an empty first table from failing, and give an
            ' empty list.
            If dsReturns.Tables.Count > 0 Then
                If dsReturns.Tables(0).Rows.Count > 0 Then

                    For i As Integer = 0 To dsReturns.Tables(0).Rows.Count - 1
                        ' Only the first column is read, and it is converted to String implicitly.
                        listaProcedures.Add(dsReturns.Tables(0).Rows(i).Item(0))
                    Next

                End If
            End If

        Catch ex As Exception
            Events.Raise(EventTypes.Error, "SeldaNia.Management.DLReports.LisaProceduresBanco", ex.ToString(), EventCodes.Form_DLForms_Execute_Procs, Nothing)
        Finally
            da.Close(strSession)
            da.Dispose()
        End Try

        Return listaProcedures

    End Function

    ''' <summary>
    ''' Deletes a report by key through rep_DelReport. It returns True when the call completes, and
    ''' False on any exception, without raising an event.
    ''' </summary>
    Public Shared Function DeleteReport(id As Integer) As Boolean
        Dim blnReturn As Boolean = False
        Dim da As DrataVia.Data.DataAccess = New DrataVia.Data.DataAccess()
        Dim strSession As String = Nothing

        Try

            Dim dacCommand As DACommand = New DACommand("rep_DelReport")
            dacCommand.CommandType = CommandType.StoredProcedure
            ' The parameter value is set in the object initializer, unlike the separate
            ' assignments used elsewhere in this class.
            dacCommand.Parameters.Add(New DAParameter("@IN_REP_N_MOI_N_CODIGO", DATypes.Int) With {
                .Value = id
            })
            ' The session is opened inside the Try, so strSession is still Nothing when building
            ' the command fails.
            strSession = da.StartSession(Constantes.GetConnectionAlias())
            da.ExecuteNonQuery(dacCommand, strSession)
            blnReturn = True
        Catch ex As Exception
            blnReturn = False
        Finally

            If da IsNot Nothing Then
                da.Close(strSession)
            End If

        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Returns the GUID column of the row whose CODIGOAUTOMATICO equals FormId in the table named
    ''' by FormApelido. It returns Nothing for invalid input, no matching row, or any exception.
    ''' </summary>
    Public Shared Function GetReportFormGuid(FormApelido As String, FormId As Integer) As String
        Dim da As DrataVia.Data.DataAccess = New DrataVia.Data.DataAccess()
        Dim strSession As String = Nothing

        ' The table name is inserted into the SQL text, so it is limited to letters, digits, "_"
        ' and "." (which allows names such as "dbo.Tabela"); blank names and ids below 1 return
        ' Nothing at once.
        If String.IsNullOrWhiteSpace(FormApelido) OrElse FormId < 1 OrElse
           FormApelido.Any(Function(ch) Not (Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "."c)) Then
            Return Nothing
        End If

        Try

            ' For FormApelido "Form_Clientes" and FormId 12 the command text is "SELECT GUID FROM
            ' Form_Clientes WHERE CODIGOAUTOMATICO = 12"; FormId is an Integer, so only digits and
            ' a sign can appear there.
            Dim dacCommand As DACommand = New DACommand(String.Format("SELECT GUID FROM {0} WHERE CODIGOAUTOMATICO = {1}", FormApelido, FormId))
            dacCommand.CommandType = CommandType.Text
            strSession = da.StartSession(Constantes.GetConnectionAlias())
            Dim formGuidTable As DataTable = da.ExecuteDataTable(dacCommand, strSession)

            If formGuidTable IsNot Nothing AndAlso formGuidTable.Rows.Count > 0 Then
                ' Only the first row is used if several match. The Finally block still closes the
                ' session after this Return.
                Return formGuidTable.Rows(0)(0).ToString()
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Errors are neither logged nor rethrown, so a failed query looks the same as a
            ' missing row.
            Return Nothing
        Finally

            If da IsNot Nothing Then
                da.Close(strSession)
            End If

        End Try
    End Function

End Class
