Imports System.Reflection
Imports System.Xml
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.SelbeRa.Management
Imports DrataVia.WFWorkflow.Objects

''' <summary>
''' The members of FormsControl that its other parts call: the request's data source results and
''' dependencies, the data source calls, and the helpers that move result values into controls.
''' </summary>
Partial Public Class FormsControl

    Private _execDataResult As New Dictionary(Of String, DataSet)
    Private _performanceStart As Date?

    ''' <summary>
    ''' Results of the data sources already run in this request, by data source name.
    ''' </summary>
    Private Property ExecDataResult As Dictionary(Of String, DataSet)
        Get
            Return _execDataResult
        End Get
        Set(value As Dictionary(Of String, DataSet))
            _execDataResult = value
        End Set
    End Property

    ''' <summary>
    ''' Navigator and ColumnNames are parallel lists: index i in both describes the same column
    ''' of Table.
    ''' </summary>
    Private Class DataTableInfo
        Public Table As DataTable
        Public Navigator As List(Of System.Xml.XPath.XPathNodeIterator)
        Public ColumnNames As List(Of String)
        Public Sub New(ByVal tableName As String)
            Me.Table = New DataTable(tableName)
            Me.Navigator = New List(Of System.Xml.XPath.XPathNodeIterator)
            Me.ColumnNames = New List(Of String)
        End Sub
    End Class

#Region "Dependências"

    ''' <summary>
    ''' Maps each data source to the form controls its PARAMETERS name as ##Control##.
    ''' </summary>
    Private Sub LoadDSDependencies()
        ExecDependencies.Clear()
        For Each dsNode As XmlNode In objXmlDataSources.SelectNodes("*/DATASOURCE[@NAME]")
            Dim names As New List(Of String)
            If dsNode.Attributes("PARAMETERS") IsNot Nothing Then
                For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(dsNode.Attributes("PARAMETERS").Value, "##(.+?)##")
                    Dim name As String = m.Groups(1).Value
                    If Not name.Equals("GUID", StringComparison.OrdinalIgnoreCase) AndAlso Not name.Equals("PARENTGUID", StringComparison.OrdinalIgnoreCase) AndAlso Not names.Contains(name) Then
                        names.Add(name)
                    End If
                Next
            End If
            ExecDependencies(dsNode.Attributes("NAME").Value) = names
        Next
    End Sub

    ''' <summary>
    ''' The value of the form control a parameter names (##Control## or the bare name), or
    ''' defaultValue when there is no such control or it holds no value.
    ''' </summary>
    Private Function GetParamValue(ByVal paramName As String, ByVal defaultValue As Object) As Object
        Dim objControl As Control = FindControlByName(paramName.Replace("#", String.Empty), Parent)
        If objControl Is Nothing OrElse Not TypeOf objControl Is IObserver Then Return defaultValue
        Dim value As Object = CType(objControl, IObserver).GetControlValue()
        If value Is Nothing OrElse String.IsNullOrWhiteSpace(Convert.ToString(value)) Then Return defaultValue
        Return value
    End Function

#End Region

#Region "Execução de datasources"

    Private Shared Function ReplaceCData(strValue As String) As String
        Return strValue.Replace("<![CDATA[", "").ToString().Replace("]]>", "").Trim()
    End Function

    Private Shared Function ConvertToDataTable(source As IEnumerable, methodName As String) As DataTable
        Return DataTools.ConvertToDataTable(source, methodName)
    End Function

    Private Shared Function ConvertToDataSet(source As Object, methodName As String) As DataSet
        Return DataTools.ConvertToDataSet(source, methodName)
    End Function

    Private Shared Function SanitizeElementName(name As String) As String
        Return RestApiClient.SanitizeElementName(name)
    End Function

    ''' <summary>
    ''' Runs the REST data source whose CONFIG holds a serialized RestApi, with the workflow item
    ''' of the request (WFLParams), if any, filling its fields.
    ''' </summary>
    Private Function Execute(ByVal dataSourceNode As XmlNode) As RestApiClient.RestApiResponse
        Dim config As RestApi
        Using sr As New IO.StringReader(dataSourceNode.SelectSingleNode("CONFIG").InnerXml)
            config = CType(New System.Xml.Serialization.XmlSerializer(GetType(RestApi)).Deserialize(sr), RestApi)
        End Using
        Dim client As New RestApiClient With {.anexoArrays = anexoArrays}
        Dim response = client.Execute(config, TryCast(HttpContext.Current?.Items("WFLParams"), Execucao.ItemParametro))
        anexoArrays = client.anexoArrays
        Return response
    End Function

    ''' <summary>
    ''' Calls the SOAP method a WEBSERVICE data source names ("Method (n)" or "Method n"), with
    ''' the values of its PARAMETERS (name þ type þ ... þ value þ test value) resolved from the
    ''' form's controls (##Control##) and the context (%%Key%%).
    ''' </summary>
    Private Function GetXmlWebService(ByVal dataSourceNode As XmlNode, ByRef methodName As String) As Object
        methodName = Split(Split(dataSourceNode.Attributes("NAME").Value, " (")(0), " ")(0)
        Dim url As String = dataSourceNode.Attributes("URL").Value
        Dim userAgent As String = If(dataSourceNode.Attributes("USERAGENT")?.Value, String.Empty)
        Dim service As Library.WebServices
        ' The mode as the designer stores it (ConfigDataSources): 1 Basic, 2 Digest, 3 WSE 3.0.
        Dim mode As String = dataSourceNode.Attributes("AUTHENTICATIONMODE")?.Value
        If dataSourceNode.Attributes("CREDENTIAL") IsNot Nothing AndAlso (mode = "1" OrElse mode = "2" OrElse mode = "3") Then
            Dim credential As String() = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(dataSourceNode.Attributes("CREDENTIAL").Value)).Split(New Char() {":"c}, 2)
            Dim authentication = If(mode = "1", Library.WebServices.WebServiceAuthenticationType.Basic, If(mode = "2", Library.WebServices.WebServiceAuthenticationType.Digest, Library.WebServices.WebServiceAuthenticationType.WSE3))
            service = New Library.WebServices(url, credential(0), If(credential.Length > 1, credential(1), String.Empty), authentication, userAgent)
        Else
            service = New Library.WebServices(url, userAgent)
        End If
        If dataSourceNode.Attributes("NIVELXML") IsNot Nothing Then service.NivelXml = dataSourceNode.Attributes("NIVELXML").Value

        Dim values As New List(Of Object)
        If dataSourceNode.Attributes("PARAMETERS") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(dataSourceNode.Attributes("PARAMETERS").Value) Then
            For Each param As String In dataSourceNode.Attributes("PARAMETERS").Value.Split(";"c)
                Dim parts As String() = Split(param, "þ")
                Dim value As String = If(parts.Length >= 2, parts(parts.Length - 2), String.Empty)
                If value.StartsWith("##") Then
                    value = Convert.ToString(GetParamValue(value, String.Empty))
                ElseIf value.StartsWith("%%") Then
                    value = Convert.ToString(GetProcedureParamValue(value))
                End If
                values.Add(GetValueAsObject(value, If(parts.Length > 1, parts(1), String.Empty)))
            Next
        End If
        Return service.ExecuteMethod(methodName, values.ToArray())
    End Function

    ''' <summary>
    ''' The text as a value of the named .NET type ("Int32", "System.DateTime", ...), for a web
    ''' service's parameter; the text itself for String or an unknown type, Nothing for a blank
    ''' value of any other type.
    ''' </summary>
    Public Shared Function GetValueAsObject(ByVal value As String, ByVal typeName As String) As Object
        Dim valueType As Type = If(String.IsNullOrWhiteSpace(typeName), Nothing, If(Type.GetType(typeName.Trim()), Type.GetType("System." & typeName.Trim())))
        If valueType Is Nothing OrElse valueType Is GetType(String) Then Return value
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        Return System.Convert.ChangeType(value, If(Nullable.GetUnderlyingType(valueType), valueType), System.Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

#Region "Dados nos controles"

    ''' <summary>
    ''' The named column of the data source's first row read as a Boolean ("True", "1", "S" or a
    ''' nonzero number); False when there is no such value.
    ''' </summary>
    Private Function GetDataSourceBoolean(ByVal dataSourceNode As XmlNode, ByVal fieldName As String) As Boolean
        Dim values As IEnumerable(Of String) = GetControlValue(fieldName, GetContentData(dataSourceNode))
        If values Is Nothing OrElse Not values.Any() Then Return False
        Dim value As String = values.First().Trim()
        Dim result As Boolean
        If Boolean.TryParse(value, result) Then Return result
        If IsNumeric(value) Then Return CDbl(value) <> 0
        Return value.Equals("S", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The values of the column named by the configuration (ParametroSaidaSel, else
    ''' ParametroSaidaValue) in every row, or Nothing.
    ''' </summary>
    Private Function GetControlValue(ByVal configNode As XmlNode, ByVal data As DataSet) As IEnumerable(Of String)
        Return GetControlValue(GetOutputField(configNode), data)
    End Function

    Private Function GetControlValue(ByVal configNode As XmlNode, ByVal data As DataTable) As IEnumerable(Of String)
        Return GetControlValue(GetOutputField(configNode), data)
    End Function

    Private Function GetControlValue(ByVal fieldName As String, ByVal data As DataSet) As IEnumerable(Of String)
        If data Is Nothing OrElse data.Tables.Count = 0 Then Return Nothing
        Return GetControlValue(fieldName, GetDataTable(data, fieldName))
    End Function

    Private Function GetControlValue(ByVal fieldName As String, ByVal data As DataTable) As IEnumerable(Of String)
        If data Is Nothing Then Return Nothing
        Dim column As String = CheckColumnName(data, fieldName)
        If String.IsNullOrWhiteSpace(column) Then Return Nothing
        Return (From row As DataRow In data.Rows
                Where Not row.IsNull(column)
                Select Convert.ToString(row(column))).ToList()
    End Function

    Private Shared Function GetOutputField(ByVal configNode As XmlNode) As String
        For Each name As String In {"ParametroSaidaSel", "ParametroSaidaValue"}
            If configNode(name) IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(configNode(name).InnerText) Then Return configNode(name).InnerText.Trim()
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' The first table holding the column, or the first table when none holds it.
    ''' </summary>
    Private Shared Function GetDataTable(ByVal data As DataSet, ByVal columnName As String) As DataTable
        If data Is Nothing OrElse data.Tables.Count = 0 Then Return Nothing
        For Each table As DataTable In data.Tables
            If Not String.IsNullOrWhiteSpace(CheckColumnName(table, columnName)) Then Return table
        Next
        Return data.Tables(0)
    End Function

    ''' <summary>
    ''' The table's own name for the column (matched ignoring case), or an empty string.
    ''' </summary>
    Private Shared Function CheckColumnName(ByVal table As DataTable, ByVal columnName As String) As String
        If table Is Nothing OrElse String.IsNullOrWhiteSpace(columnName) Then Return String.Empty
        For Each column As DataColumn In table.Columns
            If column.ColumnName.Equals(columnName, StringComparison.OrdinalIgnoreCase) Then Return column.ColumnName
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Drops the items that repeat an earlier item's value (distinctValue) or text (distinctText).
    ''' </summary>
    Private Shared Sub ValidateItemCollection(ByVal items As ListItemCollection, ByVal distinctValue As Boolean, ByVal distinctText As Boolean)
        If Not distinctValue AndAlso Not distinctText Then Return
        Dim values As New HashSet(Of String), texts As New HashSet(Of String)
        Dim index As Integer = 0
        While index < items.Count
            Dim item As ListItem = items(index)
            If (distinctValue AndAlso Not values.Add(item.Value)) Or (distinctText AndAlso Not texts.Add(item.Text)) Then
                items.RemoveAt(index)
            Else
                index += 1
            End If
        End While
    End Sub

    Private Shared Sub ControlResetItemList(ByVal control As Object)
        Dim items As ListItemCollection = TryCast(control.GetType().GetProperty("Items")?.GetValue(control, Nothing), ListItemCollection)
        If items IsNot Nothing Then items.Clear()
    End Sub

    Private Shared Sub ControlAddItem(ByVal control As Object, ByVal value As String, ByVal text As String)
        Dim items As ListItemCollection = TryCast(control.GetType().GetProperty("Items")?.GetValue(control, Nothing), ListItemCollection)
        If items IsNot Nothing Then items.Add(New ListItem(text, value))
    End Sub

    ''' <summary>
    ''' The item values that match the selected values, by value or else by text (ignoring case);
    ''' the selected values themselves when none matches.
    ''' </summary>
    Private Shared Function GetSelectedValues(ByVal items As ListItemCollection, ByVal control As Object, ByVal configNode As XmlNode, ByVal selected As IEnumerable(Of String)) As List(Of String)
        Dim result As New List(Of String)
        For Each value As String In selected
            Dim item As ListItem = items.FindByValue(value)
            If item Is Nothing Then item = items.Cast(Of ListItem).FirstOrDefault(Function(i) i.Text.Equals(value, StringComparison.OrdinalIgnoreCase))
            If item IsNot Nothing AndAlso Not result.Contains(item.Value) Then result.Add(item.Value)
        Next
        If result.Count = 0 Then result.AddRange(selected)
        Return result
    End Function

    ''' <summary>
    ''' Sets the control's property by name; False when it has no such writable property or the
    ''' value is refused.
    ''' </summary>
    Private Shared Function UpdateValueToControl(ByVal control As Object, ByVal propertyName As String, ByVal value As String) As Boolean
        Dim prop As PropertyInfo = control.GetType().GetProperty(propertyName)
        If prop Is Nothing OrElse Not prop.CanWrite Then Return False
        Try
            prop.SetValue(control, value, Nothing)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Warning, "FormsControl.UpdateValueToControl", String.Format("{0}.{1} = {2}: {3}", control.GetType().Name, propertyName, value, ex.Message), EventCodes.FORMSCONTROL_LOAD_VALUES_ERROR, Nothing)
            Return False
        End Try
    End Function

    Private Shared Function UpdateValuesToControl(ByVal control As Object, ByVal values As List(Of String)) As Boolean
        Dim prop As PropertyInfo = control.GetType().GetProperty("SelectedValues")
        If prop Is Nothing OrElse Not prop.CanWrite Then Return False
        prop.SetValue(control, values, Nothing)
        Return True
    End Function

#End Region

#Region "Performance"

    Private Sub StartPerformanceMonitoring()
        If Library.Settings.GetSetting(Of Boolean)("Lorvavex.Performance.LogFormsControl", False) Then _performanceStart = Now
    End Sub

    ''' <summary>
    ''' Raises one performance event for the form, from Load to PreRender.
    ''' </summary>
    Private Sub ClosePerformanceMonitoring()
        If _performanceStart Is Nothing Then Return
        Dim duration As TimeSpan = Now - _performanceStart.Value
        _performanceStart = Nothing
        DrataVia.Monitoring.Events.Raise(EventTypes.Information, "SelbeRa.Toolbox.Web.UI.FormsControl.Performance", String.Format("## FORMS PERFORMANCE ##{0}Control:{1}{0}Duration: {2} ms", vbCrLf, Me.UniqueID, Math.Round(duration.TotalMilliseconds)), EventCodes.PagePerformance, Nothing)
    End Sub

#End Region

End Class
