Imports System.Text.RegularExpressions
Imports DrataVia

''' <summary>
''' Classe responsável por manipular informações relacionadas a banco de dados
''' </summary>
Public Class DataTools

    ''' <summary>
    ''' Obtem o Id do Usuario do contexto atual
    ''' </summary>    
    Public Shared Function CurrentUserId() As Integer
        'return 0 for backwards compatibility
        Return If(DrataVia.ValdaRex.Management.Settings.CurrentUser IsNot Nothing, DrataVia.ValdaRex.Management.Settings.CurrentUser.Id, 0)
    End Function

    ''' <summary>
    ''' Obtem o Provider da base de dados padrão do Context
    ''' </summary>
    Public Shared Function GetProviderType() As DrataVia.Providers.ConnectionStringProvider.ProviderTypes
        ' The provider always comes from the "SelbeRa" connection, whatever alias other methods
        ' are given.
        Dim objCon As New DrataVia.ConnectionString.Connection("SelbeRa")
        Return objCon.ProviderType
    End Function

    ''' <summary>
    ''' Verifica se a coluna existe na tabela informada da base de dados temporária
    ''' </summary>
    ''' <param name="tableName">Nome da tabela</param>
    ''' <param name="columnName">Nome da coluna</param>
    Public Shared Function ColumnExists(ByVal tableName As String, ByVal columnName As String) As Boolean
        'Instancia comando
        Dim dCmd As New DataAccess.Controls.DACommand("frm_ExisteCampo") With {.CommandType = CommandType.StoredProcedure}
        dCmd.CommandType = CommandType.StoredProcedure

        'Define parâmetros
        dCmd.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_C_APELIDO", DataAccess.Controls.DATypes.String, 100))
        dCmd.Parameters("@IN_C_APELIDO").Value = tableName
        dCmd.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_C_COLUNA", DataAccess.Controls.DATypes.String, 100))
        dCmd.Parameters("@IN_C_COLUNA").Value = columnName

        Try
            ' Any non-zero scalar means the column exists. A failing call, or a scalar that CInt
            ' can't convert, logs two events and returns False, so an error reads the same as
            ' "does not exist".
            Return Convert.ToBoolean(CInt(DrataVia.DataAccess.DAContext.ExecuteScalar("SelbeRa", dCmd, "")))
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise( _
                DrataVia.Monitoring.EventTypes.Error, _
                dCmd.CommandText, _
                ex.ToString, _
                DrataVia.Monitoring.EventCodes.prResultOnlineError, _
                Nothing)
            DrataVia.Monitoring.Events.Raise( _
                DrataVia.Monitoring.EventTypes.Error, _
                dCmd.CommandText, _
                String.Format("FormName:{0}", tableName), _
                DrataVia.Monitoring.EventCodes.prResultOnlineError, _
                Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Verifica se uma tabela existe na base temporária
    ''' </summary>
    ''' <param name="tableName">Nome da tabela</param>
    Public Shared Function TableExists(ByVal tableName As String) As Boolean
        'Instancia comando
        Dim dCmd As New DataAccess.Controls.DACommand("frm_ExisteTabela")
        dCmd.CommandType = CommandType.StoredProcedure

        'Define parâmetros
        dCmd.Parameters.Add(New DataAccess.Controls.DAParameter("@IN_C_APELIDO", DataAccess.Controls.DATypes.String, 100))
        dCmd.Parameters("@IN_C_APELIDO").Value = tableName

        Try
            ' Same rule as ColumnExists: any non-zero scalar means the table exists, and errors
            ' return False.
            Return Convert.ToBoolean(CInt(DrataVia.DataAccess.DAContext.ExecuteScalar("SelbeRa", dCmd, "")))
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise( _
                 DrataVia.Monitoring.EventTypes.Error, _
                 dCmd.CommandText, _
                 ex.ToString, _
                 DrataVia.Monitoring.EventCodes.prResultOnlineError, _
                 Nothing)
            DrataVia.Monitoring.Events.Raise( _
                DrataVia.Monitoring.EventTypes.Error, _
                dCmd.CommandText, _
                String.Format("FormName:{0}", tableName), _
                DrataVia.Monitoring.EventCodes.prResultOnlineError, _
                Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Renomeia uma coluna de uma determinada tabela
    ''' </summary>
    ''' <param name="tableName">Nome da tabela a qual pertence a coluna</param>
    ''' <param name="oldColumnName">Nome antigo da coluna</param>
    ''' <param name="newColumnName">Nome novo da coluna</param>    
    Public Shared Function RenameDataColumn(ByVal tableName As String, ByVal oldColumnName As String, ByVal newColumnName As String) As Boolean

        Try
            ' A missing table or old column counts as success. Both checks return False on error,
            ' so a failed check also returns True without renaming.
            If Not TableExists(tableName) OrElse Not ColumnExists(tableName, oldColumnName) Then
                Return True
            End If

            'Instancia comando
            Dim dCmd As New DataAccess.Controls.DACommand()
            ' sp_RENAME takes objname as "table.column" with objtype COLUMN. For table "T" and
            ' column "A", objname is "T.A".
            dCmd.CommandText = "sp_RENAME"
            dCmd.CommandType = CommandType.StoredProcedure

            'Define parâmetros
            dCmd.Parameters.Add(New DataAccess.Controls.DAParameter() With { _
                                           .ParameterName = "objname",
                                             .DbType = DataAccess.Controls.DATypes.String,
                                             .Value = String.Format("{0}.{1}", tableName, oldColumnName)
                                          })
            dCmd.Parameters.Add(New DataAccess.Controls.DAParameter() With { _
                                           .ParameterName = "newname",
                                             .DbType = DataAccess.Controls.DATypes.String,
                                             .Value = newColumnName
                                          })
            dCmd.Parameters.Add(New DataAccess.Controls.DAParameter() With { _
                                           .ParameterName = "objtype",
                                             .DbType = DataAccess.Controls.DATypes.AnsiString,
                                             .Value = "COLUMN"
                                          })
            ' Runs on the "SelbeRa" connection only. A failure is logged as Critical and returns
            ' False.
            DataAccess.DAContext.ExecuteNonQuery("SelbeRa", dCmd, "")
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Critical, "Forms.DataTools.RenameDataColumn", ex.ToString, DrataVia.Monitoring.EventCodes.prError, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Executa procedimento armazenado
    ''' </summary>
    Public Shared Function ExecuteProcedure(ByVal connectionAlias As String, ByVal procedureName As String, ByVal params As IEnumerable(Of Forms.Structs.DataSourceParameter), ByVal useTestValues As Boolean) As System.Data.DataTable
        ' Any failure, including while building parameters, is logged and yields an empty
        ' DataTable. That looks the same as a procedure that returned no rows.
        Try
            'Instancia comando
            Dim dCmd As New DataAccess.Controls.DACommand()
            dCmd.CommandText = procedureName
            dCmd.CommandType = CommandType.StoredProcedure

            'Define parâmetros
            If params IsNot Nothing AndAlso params.Any Then
                For Each param In params
                    Dim paramType As DataAccess.Controls.DATypes = DataAccess.DAContext.GetDAType(connectionAlias, param.ParameterType)
                    Dim valor As Object = param.ParameterValue
                    If useTestValues Then valor = param.TestValue

                    Dim daParam As New DataAccess.Controls.DAParameter(param.ParameterName, paramType)
                    ' Empty or whitespace values, and a ParameterValue of "NULL" in any case,
                    ' leave the parameter value as Nothing.
                    If String.IsNullOrWhiteSpace(valor) OrElse (param.ParameterValue IsNot Nothing AndAlso param.ParameterValue.ToString.ToUpper = "NULL") Then
                        daParam.Value = Nothing
                    Else
                        'Substitui strs de "Context" (e.g. #PortalID#, #FrontEnd.UserId#) em casos de SQL e BLL Datasources
                        valor = DrataVia.Library.Context.ReplaceContextStrs(valor)

                        'Se Parâmetro não for de string, mas estiver vazio ou com um valor INVÁLIDO é definido como DBNull
                        Select Case paramType
                            Case DataAccess.Controls.DATypes.Boolean
                                Dim blValor As Boolean
                                ' Boolean.TryParse accepts only "True" or "False" in any case.
                                ' Values such as "1" become the text "NULL".
                                If Not Boolean.TryParse(valor, blValor) Then valor = "NULL"

                            Case DataAccess.Controls.DATypes.Currency, _
                                 DataAccess.Controls.DATypes.Decimal, _
                                 DataAccess.Controls.DATypes.Double, _
                                 DataAccess.Controls.DATypes.Int64, _
                                 DataAccess.Controls.DATypes.Int16, _
                                 DataAccess.Controls.DATypes.Int32, _
                                 DataAccess.Controls.DATypes.Byte

                                ' IsNumeric follows the current culture; text that fails it
                                ' becomes the text "NULL".
                                If Not IsNumeric(valor) Then valor = "NULL"

                            ' Values of these types, and of any type not listed (such as strings),
                            ' are passed through unchanged.
                            Case DataAccess.Controls.DATypes.Guid, _
                                 DataAccess.Controls.DATypes.DateTime, _
                                 DataAccess.Controls.DATypes.Date, _
                                 DataAccess.Controls.DATypes.Char
                                'Não precisa fazer nada para esses 
                        End Select

                        daParam.Value = valor
                    End If

                    ' Parameters are added in the order params enumerates them.
                    dCmd.Parameters.Add(daParam)
                Next
            End If

            'Executa operação
            Return DataAccess.DAContext.ExecuteDataTable(connectionAlias, dCmd, "")
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Critical, "Forms.DataTools.ExecuteProcedure", ex.ToString(), DrataVia.Monitoring.EventCodes.prError, Nothing)
            Return New DataTable()
        End Try
    End Function

    ''' <summary>
    ''' Converte um objeto numa datatable. Como é utilizado na BLL o tipo do item e um Object=Boxing. Necessário verificar o tipo do evento com o GetType, convertendo-o
    ''' </summary>
    ''' <param name="source">Objeto a ser convertido</param>
    ''' <param name="methodName">Nome da fonte</param>
    Public Shared Function ConvertToDataTable(ByVal source As IEnumerable, ByVal methodName As String) As DataTable
        ' The first element decides the shape of the table. A DataTable, XmlElement or simple
        ' value goes through GetFromSimpleType; any other object gives one column per public
        ' property of its type. A null or empty source, or a null first element, gives a table
        ' with no columns.
        Dim dataTable As New DataTable
        dataTable.TableName = methodName

        Dim Props As System.Reflection.PropertyInfo() = Nothing
        If source IsNot Nothing AndAlso source.Cast(Of Object)().FirstOrDefault() IsNot Nothing Then
            ' A DataTable element is returned as the same instance and renamed to methodName. For
            ' a simple value, only the first element ends up in the table.
            Dim simpleTypeResult As DataTable = GetFromSimpleType(source.Cast(Of Object)().FirstOrDefault())
            If simpleTypeResult IsNot Nothing Then
                simpleTypeResult.TableName = methodName
                Return simpleTypeResult
            Else
                Props = source.Cast(Of Object)().FirstOrDefault().GetType.GetProperties()
            End If
        End If

        If Props IsNot Nothing AndAlso Props.Any Then
            'Create columns from properties
            dataTable.Columns.AddRange(Props.Select(Function(p) New DataColumn(p.Name, GetColumnType(p.PropertyType))).ToArray())

            'Add all Datarows
            For Each t As Object In source
                ' Null elements are skipped, so the row count can be lower than the element count.
                If t IsNot Nothing Then
                    Dim row As DataRow = dataTable.NewRow
                    For Each prop As System.Reflection.PropertyInfo In Props
                        Try
                            Dim value As Object = prop.GetValue(t, Nothing)
                            ' Null property values leave the cell as DBNull.
                            If value IsNot Nothing Then
                                ' Nullable properties other than dates and booleans get a String
                                ' column, so a Nullable(Of Integer) holding 5 is stored as "5".
                                row(prop.Name) = value
                            End If
                        Catch ex As Exception
                            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Critical, "ConvertToDataTable", ex.ToString, DrataVia.Monitoring.EventCodes.DbAccessErrors, Nothing)
                        End Try
                    Next
                    dataTable.Rows.Add(row)
                End If
            Next
        End If

        Return dataTable
    End Function

    ''' <summary>
    ''' Adiciona uma DataTable a um DataSet
    ''' </summary>
    ''' <param name="destDataSet">DataSet de Destino</param>
    ''' <param name="sourceTable">DataTable fonte</param>
    ''' <remarks>As DT não podem estar associadas a nenhum outro DS</remarks>
    Public Shared Sub AddTableToDataSet(ByRef destDataSet As DataSet, ByVal sourceTable As DataTable)
        ' A DataTable can belong to only one DataSet, so it is removed from its current one before
        ' Add. Tables from the XmlElement path of GetFromSimpleType are still attached to their
        ' temporary DataSet.
        Dim previousDS As DataSet = sourceTable.DataSet
        If previousDS IsNot Nothing Then previousDS.Tables.Remove(sourceTable.TableName)

        ' Add throws if destDataSet already holds a table with the same name.
        destDataSet.Tables.Add(sourceTable)
    End Sub

    ''' <summary>
    ''' Executa arquivo com lista de Scripts
    ''' </summary>    
    ''' <param name="cnnAlias">Nome da Conexão que será utilizada para execução de Lay-out</param>
    Public Shared Sub ExecuteSQLFile(ByVal [file] As String, ByVal cnnAlias As String)
        'Verifica se o arquivo existe
        If IO.File.Exists([file]) Then
            'Lê arquivo
            Dim text As String = IO.File.ReadAllText([file], System.Text.Encoding.UTF8)

            ' A missing or blank file does nothing, and no error is raised.
            If Not String.IsNullOrWhiteSpace(text) Then
                'Separa texto em lista de statements (utilizando "GO" ou "/" como delimitador)
                Dim stmtList As String() = Regex.Split(text, "(?im)^\s*(GO|/)\s*$")
                For Each stmt In stmtList
                    ' Drops the captured delimiters and the blank pieces left between consecutive
                    ' separators.
                    If Not String.IsNullOrWhiteSpace(stmt) AndAlso Not Regex.IsMatch(stmt, "(?im)^\s*(GO|/)\s*$") Then
                        Dim objDaComand As New DataAccess.Controls.DACommand() With {.CommandText = stmt}
                        ' Each statement runs as its own command, in file order. An exception
                        ' leaves the loop, so later statements are not run.
                        DataAccess.DAContext.ExecuteNonQuery(cnnAlias, objDaComand, "")
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Executa texto com lista de Scripts
    ''' </summary>    
    ''' <param name="cnnAlias">Nome da Conexão que será utilizada para execução de Lay-out</param>
    Public Shared Sub ExecuteSQL(ByVal content As String, ByVal cnnAlias As String)
        ' Same splitting, filtering and order as ExecuteSQLFile, for text already in memory. Blank
        ' content does nothing.
        If Not String.IsNullOrWhiteSpace(content) Then
            'Separa texto em lista de statements (utilizando "GO" ou "/" como delimitador)
            Dim stmtList As String() = Regex.Split(content, "(?im)^\s*(GO|/)\s*$")
            For Each stmt In stmtList
                If Not String.IsNullOrWhiteSpace(stmt) AndAlso Not Regex.IsMatch(stmt, "(?im)^\s*(GO|/)\s*$") Then
                    Dim objDaComand As New DataAccess.Controls.DACommand() With {.CommandText = stmt}
                    DataAccess.DAContext.ExecuteNonQuery(cnnAlias, objDaComand, "")
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Executa comando e retorna o resultado
    ''' </summary>    
    ''' <param name="cnnAlias">Nome da Conexão que será utilizada para execução de Lay-out</param>
    Public Shared Function ExecuteCommand(ByVal [file] As String, ByVal cnnAlias As String) As DataTable
        ' The argument is sent as command text in one batch. It is not read as a file and not
        ' split on GO.
        Dim objDaComand As New DataAccess.Controls.DACommand() With {.CommandText = [file]}
        Return DataAccess.DAContext.ExecuteDataTable(cnnAlias, objDaComand, "")
    End Function

#Region " CONVERT DATATABLE "

    Private Shared Function IsCollection(ByVal pType As Type) As Boolean
        ' String is excluded because it implements IEnumerable of Char.
        Return pType IsNot GetType(String) AndAlso GetType(IEnumerable).IsAssignableFrom(pType)
    End Function

    Private Shared Function GetFromSimpleType(ByVal source As Object) As System.Data.DataTable
        If source Is Nothing Then Return Nothing

        Dim type As Type = source.GetType
        ' Exact type match only; a subclass of DataTable returns Nothing here and goes to the
        ' property path.
        If type Is GetType(DataTable) Then
            'Adiciona DT sem modificações
            Return DirectCast(source, DataTable)

        ElseIf source.GetType Is GetType(Xml.XmlElement) Then
            'Adiciona nova DT a partir do texto
            Dim tempDs As New DataSet()

            ' The schema is inferred from the element's XML, and only the first inferred table is
            ' returned; it stays attached to tempDs.
            tempDs.ReadXml(GetStream(DirectCast(source, Xml.XmlElement).OuterXml))
            If tempDs IsNot Nothing AndAlso tempDs.Tables.Count > 0 Then
                Return tempDs.Tables(0)
            Else
                Return New DataTable()
            End If

        ElseIf IsPrimitiveType(type) Then 'String, int, DateTime etc... - Não pode ser Enumerable
            'Adiciona nova DT a partir da propriedade
            Dim newDT As New System.Data.DataTable()
            ' The column is named after the type, so an Integer value gives a one-row table with a
            ' column named "Int32".
            newDT.Columns.Add(type.Name, type)
            Dim newRow As DataRow = newDT.NewRow
            newRow(type.Name) = source

            newDT.Rows.Add(newRow)
            Return newDT

        Else
            Return Nothing

        End If
    End Function

    Private Shared Function IsPrimitiveType(ByVal T As Type) As Boolean
        ' Only exact matches count; Nullable types, enums and Guid are not treated as simple here.
        Return Type.GetType("System.String") = T _
            OrElse Type.GetType("System.Boolean") = T _
            OrElse Type.GetType("System.Byte") = T _
            OrElse Type.GetType("System.DateTime") = T _
            OrElse Type.GetType("System.Decimal") = T _
            OrElse Type.GetType("System.Double") = T _
            OrElse Type.GetType("System.Single") = T _
            OrElse Type.GetType("System.Int32") = T _
            OrElse Type.GetType("System.UInt32") = T _
            OrElse Type.GetType("System.Int64") = T _
            OrElse Type.GetType("System.UInt64") = T _
            OrElse Type.GetType("System.Int16") = T _
            OrElse Type.GetType("System.Char") = T _
            OrElse Type.GetType("System.UInt16") = T _
            OrElse Type.GetType("System.SByte") = T
    End Function

    Private Shared Function GetStream(ByVal xmlText As [String]) As System.IO.Stream
        ' OuterXml carries no XML declaration, so the text is encoded as UTF-8, which is what
        ' ReadXml assumes without one.
        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(xmlText))
    End Function

    Private Shared Function GetColumnType(ByVal baseType As Type) As Type
        ' DataColumn does not accept Nullable(Of T) as its type, so nullables are mapped by their
        ' full name: dates become DateTime, booleans become Boolean, and all others become String.
        If Not baseType.FullName.ToLower.Contains("nullable") Then Return baseType

        If baseType.FullName.ToLower.Contains("date") Then
            Return GetType(DateTime)
        ElseIf baseType.FullName.ToLower.Contains("boolean") Then
            Return GetType(Boolean)
        Else
            Return GetType(String)
        End If
    End Function

#End Region

End Class
