' Loads the rows behind a form's data sources from several kinds of origin (an XML document, a
' stored procedure, a generated form query, a web service result, a REST response) and returns
' each as a DataSet, or Nothing when there is nothing to show. Loaded DataSets can be kept per
' data-source name in the ExecDataResult dictionary, and ExecDependencies is searched to find
' which data sources depend on a given control. Stored procedures go through ExecuteProcedure,
' which builds typed parameters from encoded strings, resolves context and GUID tokens, and caches
' each result table in HttpContext.Current.Items for the rest of the request, keyed by connection,
' procedure and parameter values.
Imports System.Collections.Specialized
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports DrataVia.Data
Imports DrataVia.DataAccess
Imports DrataVia.Library
Imports DrataVia.Objects
Imports DrataVia.DataAccess.Controls
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Toolbox.Entity
Imports DrataVia.WFWorkflow.Objects

Partial Public Class FormsControl
    Inherits Control

#Region "Variables"

#End Region

#Region "Auxiliares"

    ''' <summary>
    ''' True only when a data source other than controlName itself lists controlName among its
    ''' dependencies, so a self-dependency is ignored. With {"A": ["A"], "B": ["A"]} the call for
    ''' "A" is True because of B; with only "A": ["A"] it is False.
    ''' </summary>
    Friend Function HasDependents(ByVal controlName As String) As Boolean
        Dim result = (From k In ExecDependencies.Keys
                      Where Not k = controlName AndAlso ExecDependencies(k).Contains(controlName)
                      Select k)
        Return result.Any
    End Function

    ''' <summary>
    ''' Unlike HasDependents, this does not exclude the control's own key, so a self-dependent
    ''' source is listed too. With {"A": ["A"], "B": ["A"]} the call for "A" gives A and B, in the
    ''' dictionary's key order.
    ''' </summary>
    Private Function ListDependentDataSources(ByVal controlName As String) As List(Of String)
        Dim result = (From k In ExecDependencies.Keys
                      Where ExecDependencies(k).Contains(controlName)
                      Select k)
        Return result.ToList
    End Function

#End Region

#Region "Execução de datasources"

    ''' <summary>
    ''' Returns Nothing when the name has no entry, so a caller cannot tell a missing entry from one
    ''' stored as Nothing.
    ''' </summary>
    Private Function GetDSFromCache(ByVal dsName As String) As System.Data.DataSet
        Dim result As DataSet = Nothing
        Dim execData As Dictionary(Of String, DataSet) = ExecDataResult
        If execData.ContainsKey(dsName) Then
            result = execData(dsName)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Overwrites any existing entry for the name, then writes the dictionary back through the
    ''' ExecDataResult property so that whatever its setter does happens after every change.
    ''' </summary>
    Private Sub SaveDSToCache(ByVal dsName As String, ByVal contentData As DataSet)
        Dim execData As Dictionary(Of String, System.Data.DataSet) = ExecDataResult
        If execData.ContainsKey(dsName) Then
            execData(dsName) = contentData
        Else
            execData.Add(dsName, contentData)
        End If
        ExecDataResult = execData
    End Sub

    ''' <summary>
    ''' Removing a name that is not present changes nothing, but the dictionary is still written
    ''' back through ExecDataResult.
    ''' </summary>
    Private Sub RemoveDSFromCache(ByVal dsName As String)
        Dim execData As Dictionary(Of String, DataSet) = ExecDataResult
        If execData.ContainsKey(dsName) Then
            execData.Remove(dsName)
        End If
        ExecDataResult = execData
    End Sub

    ''' <summary>
    ''' Only the workflow branch of this condition skips the NAME check, yet the body reads NAME and
    ''' looks it up in XmlDataSources, so a workflow data source must have both.
    ''' </summary>
    Private Function LoadXMLData(ByVal dataSourceNode As XmlNode) As System.Data.DataSet
        'filtra para leitura apenas conexões Xml de fato usadas no WF
        If ((CObj(Me.Parent).HasWorkflowCheckedXmlSource OrElse Me.IsEmpty) AndAlso CObj(Me.Parent).IsWorkFlowForm) OrElse (CObj(Me.Parent).IsFormsContext AndAlso dataSourceNode.Attributes("NAME") IsNot Nothing AndAlso XmlDataSources.Contains(dataSourceNode.Attributes("NAME").Value)) Then
            DrataVia.Library.Trace.Write("FORMSCONTROL LOADXMLDATA", dataSourceNode.Attributes("NAME").Value)
            Dim xdDataSource As XmlDocument = XmlDataSources(dataSourceNode.Attributes("NAME").Value)
            ' Reloads the stored document in place from its own text after a round trip through
            ' XElement, so later reads of this XmlDataSources entry see the re-serialized form.
            xdDataSource.LoadXml(XElement.Parse(xdDataSource.OuterXml).ToString())
            Dim tempResult As New System.Data.DataSet
            Dim arrXPath As StringCollection = XPathBuilder.GetXPath(xdDataSource)
            'trabalha obtendo os filhos de cada path criando as tabelas
            If arrXPath.Count > 0 Then
                ' Groups the column XPaths by how many "/" segments they have, giving one table
                ' per depth. The depth of the first path is named RESULT; any other depth is named
                ' after its next-to-last segment. For "/root/item/@id" the split gives "", root,
                ' item, @id, so the count is 4 and the name is "item".
                Dim mapa As New Dictionary(Of Integer, DataTableInfo)

                Dim nparts As Integer = arrXPath(0).Split("/"c).Count()
                mapa.Add(nparts, New DataTableInfo("RESULT"))

                Dim enumXPath As StringEnumerator = arrXPath.GetEnumerator
                While (enumXPath.MoveNext)
                    Dim strXPath As String = enumXPath.Current
                    nparts = strXPath.Split("/"c).Count()
                    If Not mapa.ContainsKey(nparts) Then
                        Dim tableName As String = strXPath.Split("/"c)(strXPath.Split("/"c).Count() - 2)
                        mapa.Add(nparts, New DataTableInfo(tableName))
                    End If
                    Dim xtable As DataTable = mapa.Item(nparts).Table
                    Dim xnavList As List(Of XPath.XPathNodeIterator) = mapa.Item(nparts).Navigator

                    mapa.Item(nparts).ColumnNames.Add(strXPath)

                    xtable.Columns.Add(strXPath, GetType(String))
                    ' Each column keeps its own node iterator. If an attribute path selects
                    ' nothing, it is retried as a child element, so "/root/item/@id" becomes
                    ' "/root/item/id".
                    Dim iter As XPath.XPathNodeIterator = xdDataSource.CreateNavigator().Select(strXPath)
                    If iter.Count = 0 Then
                        iter = xdDataSource.CreateNavigator().Select(strXPath.Replace("@", String.Empty))
                    End If
                    xnavList.Add(iter)
                End While
                ' Rows are built by advancing a table's iterators in step. The first column's
                ' iterator sets how many rows there are, and every other column takes the node at
                ' the same position. Tables that end up with no rows are not added.
                For Each xtable As Integer In mapa.Keys
                    Dim table As DataTable = mapa.Item(xtable).Table
                    Dim xnavList As List(Of XPath.XPathNodeIterator) = mapa.Item(xtable).Navigator
                    While xnavList(0).MoveNext
                        Dim row As DataRow = table.NewRow
                        row.Item(mapa.Item(xtable).ColumnNames.Item(0)) = ReplaceCData(xnavList(0).Current.Value)
                        For i As Integer = 1 To xnavList.Count - 1
                            xnavList(i).MoveNext()
                            row.Item(mapa.Item(xtable).ColumnNames.Item(i)) = ReplaceCData(xnavList(i).Current.Value)
                        Next
                        table.Rows.Add(row)
                    End While
                    If table.Rows.Count > 0 Then DataTools.AddTableToDataSet(tempResult, table)
                Next
            End If
            'retorna o XMLDOCUMENT COM OS DADOS
            If tempResult.Tables.Count > 0 Then Return tempResult
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The NAME attribute is cut at the first " (", so "spItems (dbo)" runs procedure "spItems" on
    ''' the CONNECTION attribute. PARAMETERS is split on ";" into encoded entries that
    ''' ExecuteProcedure decodes, and a blank attribute sends no parameters.
    ''' </summary>
    Private Function LoadProcedureData(ByVal dataSourceNode As XmlNode) As DataSet
        Dim connect As String, metodo As String
        Dim params As String() = Nothing
        If dataSourceNode IsNot Nothing Then
            connect = dataSourceNode.Attributes("CONNECTION").Value
            metodo = Split(dataSourceNode.Attributes("NAME").Value, " (")(0)
            If Not dataSourceNode.Attributes("PARAMETERS") Is Nothing Then
                If Not dataSourceNode.Attributes("PARAMETERS").InnerText.Trim = "" Then
                    params = dataSourceNode.Attributes("PARAMETERS").Value.Split(";"c)
                End If
            End If
            Dim result As DataTable = ExecuteProcedure(connect, metodo, params, "")
            If result IsNot Nothing Then
                If result.Rows.Count > 0 Then
                    ' Copies the rows into a new table whose columns are added by name only, so
                    ' every column is a String column. This also keeps the returned DataSet apart
                    ' from the DataTable that ExecuteProcedure keeps in the request cache, since
                    ' one DataTable can belong to only one DataSet.
                    Dim ds As New DataSet
                    ds.Tables.Add(New DataTable())
                    For Each column As DataColumn In result.Columns
                        ds.Tables(0).Columns.Add(column.ColumnName)
                    Next
                    For Each row As DataRow In result.Rows
                        ds.Tables(0).Rows.Add(row.ItemArray)
                    Next
                    Return ds
                End If
            End If
        End If
        ' A procedure that returns no rows and one that failed look the same here, because
        ' ExecuteProcedure returns an empty table on failure.
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a DataSourceFormConfig from the node and has it generate a query script. A blank
    ''' script gives Nothing; otherwise the script runs on the alias from
    ''' Constantes.GetConnectionAlias and its DataSet is returned as is.
    ''' </summary>
    Private Function LoadFormData(ByVal dataSourceNode As XmlNode) As DataSet
        If (dataSourceNode Is Nothing) Then
            Return Nothing
        Else
            '//Cria objeto DataSourceFormConfig com as configurações do datasource
            Dim objFormConfig As DataSourceFormConfig = DataSourceFormConfig.RecuperaConfig(XElement.Parse(dataSourceNode.OuterXml))

            '//Cria o script de acesso ao formulário
            Dim strScript As String = DataSourceFormConfig.GerarScript(objFormConfig)

            '//Se existir script, executa o mesmo e retorna o DataSet
            If String.IsNullOrWhiteSpace(strScript) Then
                Return Nothing
            Else
                '//Recupera a conexão
                Dim strConnAlias As String = DrataVia.SelbeRa.Structs.Constantes.GetConnectionAlias()
                Dim dsData As DataSet
                '//Executa o script e retorna o DataSet
                Dim cmdDaQuery As New DrataVia.DataAccess.Controls.DACommand(strScript)
                dsData = DAContext.ExecuteDataSet(strConnAlias, cmdDaQuery, "")
                If dsData IsNot Nothing Then
                    Return dsData
                Else
                    Return Nothing
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Chooses how to shape the web service result by its runtime type. A list of dictionaries
    ''' gives one row per dictionary, and a single dictionary gives one row. Any other enumerable
    ''' except a string goes through ConvertToDataTable. A DataTable is used directly, and a DataSet
    ''' gives its first table. Everything else, strings included, is returned through
    ''' ConvertToDataSet without the row check below.
    ''' </summary>
    Private Function LoadSOAPData(ByVal dataSourceNode As XmlNode) As System.Data.DataSet
        Dim retorno As DataSet
        Dim strWsMethodName As String = String.Empty
        Dim objWsResult As Object
        Dim objEnumerable As System.Collections.IEnumerable
        ''''obtém serviço e seu resultado'''''
        objWsResult = GetXmlWebService(dataSourceNode, strWsMethodName)
        objEnumerable = TryCast(objWsResult, System.Collections.IEnumerable)
        Dim tempResult As New DataSet
        Dim resultTable As New DataTable("RESULT")
        If objEnumerable IsNot Nothing AndAlso TypeOf objWsResult Is List(Of Dictionary(Of String, Object)) Then
            '''trata resultados em lista
            Dim lstCol As List(Of Dictionary(Of String, Object)) = TryCast(objWsResult, List(Of Dictionary(Of String, Object)))
            resultTable.TableName = strWsMethodName
            ' Columns and their types come only from the first dictionary. Every later dictionary
            ' may use only those keys, and its values must fit those column types.
            For Each rowitem As KeyValuePair(Of String, Object) In lstCol.FirstOrDefault
                resultTable.Columns.Add(New DataColumn(rowitem.Key, rowitem.Value.GetType))
            Next
            For Each coluna As Dictionary(Of String, Object) In lstCol
                Dim newrow As DataRow
                newrow = resultTable.NewRow
                For Each rowitem As KeyValuePair(Of String, Object) In coluna
                    newrow(rowitem.Key) = rowitem.Value
                Next
                resultTable.Rows.Add(newrow)
            Next
        ElseIf objEnumerable IsNot Nothing AndAlso TypeOf objWsResult Is Dictionary(Of String, Object) Then
            '''trata resultados em lista
            Dim coluna As Dictionary(Of String, Object) = TryCast(objWsResult, Dictionary(Of String, Object))
            resultTable.TableName = strWsMethodName
            For Each rowitem As KeyValuePair(Of String, Object) In coluna
                resultTable.Columns.Add(New DataColumn(rowitem.Key, rowitem.Value.GetType))
            Next
            Dim newrow As DataRow
            newrow = resultTable.NewRow
            For Each rowitem As KeyValuePair(Of String, Object) In coluna
                newrow(rowitem.Key) = rowitem.Value
            Next
            resultTable.Rows.Add(newrow)
        Else
            ' String implements IEnumerable of Char, so it is excluded here so that a string
            ' result reaches the single-value branch instead of being split into characters.
            If objEnumerable IsNot Nothing AndAlso Not objWsResult.GetType() Is System.Type.GetType("System.String") Then
                'resultado enumerável (é uma lista ou algo assim)
                resultTable = ConvertToDataTable(objEnumerable, strWsMethodName)
            Else
                ' The check is on the exact runtime type, so an object of a type derived from
                ' DataTable or DataSet does not match and falls through to ConvertToDataSet.
                If objWsResult IsNot Nothing AndAlso objWsResult.GetType() Is GetType(DataTable) Then
                    resultTable = CType(objWsResult, DataTable)
                Else
                    If objWsResult IsNot Nothing AndAlso objWsResult.GetType() Is GetType(DataSet) Then
                        'retorna o XML para o DataSet
                        If CType(objWsResult, DataSet).Tables.Count > 0 Then resultTable = CType(objWsResult, DataSet).Tables(0)
                    Else
                        'resultado não enumerável (é uma string ou objeto único)
                        Return ConvertToDataSet(objWsResult, strWsMethodName)
                    End If
                End If
            End If
        End If
        ' The table is added only if it has rows, so an empty result of any shape ends as Nothing.
        If resultTable.Rows.Count > 0 Then DataTools.AddTableToDataSet(tempResult, resultTable)
        'retorna o XMLDOCUMENT COM OS DADOS
        If tempResult.Tables.Count > 0 Then
            retorno = tempResult
        Else
            retorno = Nothing
        End If

        Return retorno
    End Function

    ''' <summary>
    ''' The CONFIG child's inner XML is deserialized into a RestApi. The call itself is made by
    ''' Execute on the same node, and its Result text must be well-formed XML.
    ''' </summary>
    Private Function LoadRESTData(ByVal dataSourceNode As XmlNode) As System.Data.DataSet
        Dim configTag = dataSourceNode.SelectSingleNode("CONFIG")?.InnerXml
        Dim tempResult As New DataSet
        Dim xdoc As New XmlDocument
        xdoc.LoadXml(configTag)

        Dim x As New System.Xml.Serialization.XmlSerializer(GetType(RestApi))
        Dim I As RestApi
        Using sr As TextReader = New StringReader(configTag)
            I = CType(x.Deserialize(sr), RestApi)
        End Using
        Dim response = Execute(dataSourceNode)
        Dim result As New XmlDocument
        result.LoadXml(response.Result)
        ' The sanitized name is both the path used to find the response's top element and the name
        ' given to the resulting table. The response's root element must carry that name, or first
        ' is Nothing.
        I.Name = SanitizeElementName(I.Name)
        Dim first = result.SelectSingleNode(I.Name)
        ' When the top element holds only text, that text becomes a one-value list for
        ' ConvertToDataTable. Blank text gives an empty list and so no table.
        If Not first.HasChildNodes Then
            Dim input As New List(Of Object)
            If Not String.IsNullOrWhiteSpace(first.InnerText) Then
                input.Add(first.InnerText)
            End If
            Dim resultTable = ConvertToDataTable(input, I.Name)
            If resultTable IsNot Nothing AndAlso resultTable.Rows.Count > 0 Then
                DataTools.AddTableToDataSet(tempResult, resultTable)
            End If
        Else
            ' ReadXml infers one table per nested element level and links them with relations and
            ' keys. These are all stripped so that each table stands alone. Foreign keys are
            ' removed from every table before any table's constraints are cleared, because a
            ' unique constraint cannot be removed while a foreign key still refers to it.
            Using sr As TextReader = New StringReader(response.Result)
                tempResult.ReadXml(sr)
            End Using
            tempResult.Relations.Clear()
            For Each table As System.Data.DataTable In tempResult.Tables
                If table.Constraints IsNot Nothing AndAlso table.Constraints.Count > 0 Then
                    Dim constraints As Constraint() = table.Constraints.Cast(Of Object) _
                    .Where(Function(c) TypeOf c Is System.Data.ForeignKeyConstraint) _
                    .Select(Function(c) CType(c, Constraint)).ToArray()
                    For Each c As Constraint In constraints
                        table.Constraints.Remove(c)
                    Next
                End If
            Next
            For Each Table As System.Data.DataTable In tempResult.Tables
                If Table.PrimaryKey IsNot Nothing AndAlso Table.PrimaryKey.Length > 0 Then
                    Table.PrimaryKey = Nothing
                End If
                Table.Constraints.Clear()
            Next
            ' With a single inferred table, its name is left as ReadXml gave it.
            If tempResult.Tables.Count > 1 Then 'Como apenas as tabelas de um nível abaixo da principal ficam ligadas a principal, podemos nomear a principal como o nome indicado para o primeiro nível de dados
                tempResult.Tables(0).TableName = I.Name
            End If
        End If
        If tempResult.Tables.Count > 0 Then
            Return tempResult
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Resolves context tokens in the value. If the value started with "%%" and resolves to blank,
    ''' DBNull is used instead, so the procedure gets a database NULL rather than an empty string.
    ''' </summary>
    Private Function GetProcedureParamValue(ByVal paramValue As String) As Object
        Dim ret As Object = DrataVia.Library.Context.ReplaceContextStrs(paramValue)
        If String.IsNullOrWhiteSpace(CStr(ret)) AndAlso paramValue.StartsWith("%%") Then
            ret = DBNull.Value
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Each parameter entry has four fields split on "þ": name, type name (mapped by
    ''' DAContext.GetDAType for this connection), size and value. An entry with fewer fields throws
    ''' inside the Try, so the whole call ends in the Catch and returns an empty table.
    ''' </summary>
    Public Function ExecuteProcedure(ByVal pstrConnectionString As String, ByVal pstrProcedure As String, ByVal Optional pstrParametros As String() = Nothing, ByVal Optional ControlId As String = "") As DataTable
        Dim dtResult As DataTable
        Dim obj As New DrataVia.Data.DataAccess()
        Dim sessionKey As String = obj.StartSession(pstrConnectionString)
        Dim cmd As DACommand
        Try
            cmd = New DACommand(pstrProcedure)
            cmd.CommandType = CommandType.StoredProcedure
            'Adiciona os parâmetros
            If Not pstrParametros Is Nothing Then
                For i As Integer = 0 To pstrParametros.Length - 1
                    Dim strName As String = Split(pstrParametros(i), "þ")(0), pdaType As DATypes = DAContext.GetDAType(pstrConnectionString, Split(pstrParametros(i), "þ")(1)), intSize As Integer = CInt(Split(pstrParametros(i), "þ")(2)), strValue As String = Split(pstrParametros(i), "þ")(3)
                    ' A value of "NULL" in any case means the parameter is not added at all. An
                    ' Int literal that is not numeric, and a text-type literal that is not
                    ' numeric, are also turned into "NULL" and dropped. For example, a VarChar
                    ' value "abc" is dropped while "123" is kept; values starting with "%%" or
                    ' "##" are always kept.
                    If Not strValue.ToUpper = "NULL" Then
                        Select Case pdaType
                            Case DATypes.Int
                                If (Not strValue.StartsWith("%%")) AndAlso (Not strValue.StartsWith("##")) AndAlso (Not IsNumeric(strValue)) Then
                                    strValue = "NULL"
                                End If
                            Case DATypes.NChar, DATypes.NVarChar, DATypes.Char, DATypes.VarChar, DATypes.NText, DATypes.Text
                                If (Not IsNumeric(strValue)) And (Not strValue.StartsWith("%%")) And (Not strValue.StartsWith("##")) Then strValue = "NULL"
                        End Select
                    End If
                    ' Only this check trims, so a value such as " null " passes the type checks
                    ' above but is still dropped here.
                    If Not strValue.Trim.ToUpper = "NULL" Then
                        cmd.Parameters.Add(New DAParameter(strName, pdaType, intSize))
                        If strValue.StartsWith("%%") Then
                            If HttpContext.Current.Items("ControlId") IsNot Nothing Then
                                ControlId = CStr(HttpContext.Current.Items("ControlId"))
                            End If
                            'Verifica se o parâmetro é um valor de contexto
                            cmd.Parameters(strName).Value = GetProcedureParamValue(strValue)
                            ' For the process item id, the value from GetProcedureParamValue is
                            ' replaced by the raw context resolution, with blank mapped to 0
                            ' rather than DBNull. "%%WFLPARAMS.ITEMPROCESSO.ID%%" matches once the
                            ' percent signs are removed.
                            If strValue.Replace("%", "").ToUpper = "WFLPARAMS.ITEMPROCESSO.ID" Then
                                cmd.Parameters(strName).Value = DrataVia.Library.Context.ReplaceContextStrs(strValue)
                                If String.IsNullOrWhiteSpace(CStr(cmd.Parameters(strName).Value)) Then
                                    cmd.Parameters(strName).Value = 0
                                End If
                            End If
                        ElseIf strValue.StartsWith("##") Then
                            'Se for GUID obtem o GUID pelo método nativo... > resolvemos em 6/2017 <<<<<<
                            If strValue.Replace("#", "").ToUpper = "PARENTGUID" Then
                                cmd.Parameters(strName).Value = String.Empty
                                Dim foundParentGUID As Boolean = False
                                If If(Me Is Nothing, Nothing, MyClass.Parent) IsNot Nothing Then
                                    ' This assigns the class field objSubjectAdapter, so the
                                    ' adapter found here is shared state on the control, not a
                                    ' local value.
                                    objSubjectAdapter = CType(MyClass.Parent.FindControl(strSubjectAdapter), ISubjectAdapter)
                                    If objSubjectAdapter IsNot Nothing Then
                                        Dim subj As Subject = objSubjectAdapter.GetSubject()
                                        If subj?.ValueObject?.GetProperty("ParentGUID") IsNot Nothing Then
                                            cmd.Parameters(strName).Value = subj.ValueObject.GetProperty("ParentGUID")
                                            If Not String.IsNullOrWhiteSpace(CStr(cmd.Parameters(strName).Value)) Then
                                                foundParentGUID = True
                                            End If
                                        End If
                                    End If
                                End If
                                If foundParentGUID = False Then
                                    Dim qs As String = HttpContext.Current.Request.QueryString("ParentGUID")
                                    If Not String.IsNullOrWhiteSpace(qs) Then
                                        cmd.Parameters(strName).Value = HttpContext.Current.Request.QueryString("ParentGUID")
                                    Else
                                        'Caso o objeto responsável não possua a GUID, traduzimos da URL caso esteja presente (o que deixou de ser caso em 7/2018) ... fizemos o replace do erro
                                        Dim tempIndex As Integer = -1
                                        ' The search is case-insensitive, and 11 is the length of
                                        ' "PARENTGUID=". For the referrer query
                                        ' "?a=1&ParentGUID=abc&b=2" the match is at 5, the text
                                        ' from 16 is "abc&b=2", and cutting at "&" gives "abc".
                                        If HttpContext.Current.Request.UrlReferrer IsNot Nothing Then tempIndex = HttpContext.Current.Request.UrlReferrer.Query.ToUpperInvariant().IndexOf("PARENTGUID=")
                                        If tempIndex > -1 Then
                                            qs = HttpContext.Current.Request.UrlReferrer.Query.Substring(tempIndex + 11)
                                            tempIndex = qs.IndexOf("&")
                                            If tempIndex > -1 Then qs = qs.Substring(0, tempIndex)
                                            cmd.Parameters(strName).Value = qs
                                        End If
                                    End If
                                End If
                            ElseIf strValue.Replace("#", "").ToUpper = "GUID" Then
                                'Se for GUID obtem o GUID pelo método nativo... > resolvemos em 6/2017 <<<<<<
                                cmd.Parameters(strName).Value = String.Empty
                                Dim foundGUID As Boolean = False
                                If If(Me Is Nothing, Nothing, MyClass.Parent) IsNot Nothing Then
                                    objSubjectAdapter = CType(MyClass.Parent.FindControl(strSubjectAdapter), ISubjectAdapter)
                                    If objSubjectAdapter IsNot Nothing Then
                                        Dim subj As Subject = objSubjectAdapter.GetSubject()
                                        If subj?.ValueObject?.GetProperty("GUID") IsNot Nothing Then
                                            cmd.Parameters(strName).Value = subj.ValueObject.GetProperty("GUID")
                                            foundGUID = True
                                        End If
                                    End If
                                End If
                                If foundGUID = False Then
                                    Dim qs As String = HttpContext.Current.Request.QueryString("RecordGUID")
                                    If Not String.IsNullOrWhiteSpace(qs) Then
                                        cmd.Parameters(strName).Value = HttpContext.Current.Request.QueryString("RecordGUID")
                                    Else
                                        '//Caso o objeto responsável não possua a GUID, traduzimos da URL caso esteja presente (o que deixou de ser caso em 7/2018) ... fizemos o replace do erro
                                        Dim tempIndex As Integer = -1
                                        If HttpContext.Current.Request.UrlReferrer IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(HttpContext.Current.Request.UrlReferrer.Query) Then tempIndex = HttpContext.Current.Request.UrlReferrer.Query.ToUpperInvariant().IndexOf("RECORDGUID=")
                                        If tempIndex > -1 Then
                                            qs = HttpContext.Current.Request.UrlReferrer.Query.Substring(tempIndex + 11)
                                            tempIndex = qs.IndexOf("&")
                                            If tempIndex > -1 Then qs = qs.Substring(0, tempIndex)
                                            cmd.Parameters(strName).Value = qs
                                        End If
                                    End If
                                End If
                            ElseIf strValue.Replace("#", "").ToUpper = "WFLPARAMS.ITEMPROCESSO.ID" Then
                                cmd.Parameters(strName).Value = DrataVia.Library.Context.ReplaceContextStrs(strValue)
                                If String.IsNullOrWhiteSpace(CStr(cmd.Parameters(strName).Value)) Then
                                    cmd.Parameters(strName).Value = 0
                                End If
                            Else
                                ' Any other "##" token goes to GetParamValue, with DBNull as the
                                ' default.
                                cmd.Parameters(strName).Value = GetParamValue(strValue, DBNull.Value)
                            End If
                        Else
                            ' A literal value is passed as its string, so any conversion to the
                            ' declared type is left to the data layer.
                            cmd.Parameters(strName).Value = strValue
                        End If
                    End If
                Next
            End If

            ' The cache key is the connection, the procedure, then name|value| for each parameter
            ' in the order added, for example "conn|spX|@Id|5|". Dropped NULL parameters are not
            ' part of it. Items lives for one HTTP request only, so the cache is per request.
            Dim sbCacheKey As New StringBuilder()
            sbCacheKey.AppendFormat("{0}|{1}|", pstrConnectionString, pstrProcedure)
            For i As Integer = 0 To cmd.Parameters.Count - 1
                sbCacheKey.AppendFormat("{0}|{1}|", cmd.Parameters(i).ParameterName, cmd.Parameters(i).Value)
            Next
            ' A cache hit hands back the same DataTable instance to every caller in the request
            ' with the same key.
            dtResult = CType(HttpContext.Current.Items(sbCacheKey.ToString()), DataTable)

            'caso nao tenha obtido tabela do cache, ou seja, nao haja tabela correspondente aos parametros, executa novamente
            If dtResult IsNot Nothing Then
                ' The Finally block still runs on this early return, so the session is closed on a
                ' cache hit too.
                Return dtResult
            Else
                dtResult = obj.ExecuteDataTable(cmd, sessionKey)
                'se nao existir, salva resultado no cache
                If Not HttpContext.Current.Items.Contains(sbCacheKey.ToString()) Then HttpContext.Current.Items.Add(sbCacheKey.ToString(), dtResult)
            End If
        Catch ex As Exception
            ' On any failure a warning is raised with the procedure name, plus the workflow log
            ' text when that context value exists. An empty table is returned instead of Nothing,
            ' and it is not cached, so a later call in the same request runs the procedure again.
            Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "SelbeRa.Toolbox.Web.UI.FormsControl.Execute:" + pstrProcedure,
                     ex.ToString,
                     Monitoring.EventCodes.WFForm, CObj(Nothing))
            If Not DrataVia.Library.Context.GetContextValue("SelbeRaWorkflowLogInformation") Is Nothing Then
                Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "SelbeRa.Toolbox.Web.UI.FormsControl.Execute:" + pstrProcedure,
                         CStr(DrataVia.Library.Context.GetContextValue("SelbeRaWorkflowLogInformation")),
                         Monitoring.EventCodes.WFForm, CObj(Nothing))
            End If
            dtResult = New DataTable
        Finally
            'os datareaders devem ser fechados para liberar o tempo de execução
            obj.Close(sessionKey)
            obj.Dispose()
        End Try
        Return dtResult
    End Function


#End Region

End Class
