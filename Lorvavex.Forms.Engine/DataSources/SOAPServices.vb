' Plugs a SOAP web-service data source into the forms engine. It reads and writes the service
' definition as a DATASOURCE XML element, rewrites parameter bindings, calls the service and turns
' its reply into a DataSet. LoadConfigFromFile and ExportFileConfig mirror each other over the
' same attribute names and the 'þ'-separated parameter format, so a change to one must be matched
' in the other. RunDataSource resolves parameter values from the form, runs the call through the
' library SOAP client and passes a successful result to ConvertToDataset. The conversion builds
' the table schema with CreateDataTables first, then fills rows with LoadDataTables,
' AppendRowsToDataTable and GetPropertyValue, which read the result by reflection and match
' columns to properties by name.
Imports System.Linq
Imports System.Reflection
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Imports DrataVia.Library.Services
Imports DrataVia.Library
Imports DrataVia.Monitoring

Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Interfaces

Namespace DataSources
#Region "SOAP Services"
    Public Class SOAPServices
        Inherits DataSourceProvider

        ''' <summary>
        ''' Serializable configuration for one SOAP data source. FieldDependencies is computed from
        ''' the parameters on each read and is not stored, so only SOAPConfig and the inherited
        ''' members carry state.
        ''' </summary>
        <Serializable()>
        Public Class SOAPServiceConfig
            Inherits Lorvavex.Forms.Structs.DataSourceConfig
            Public Property SOAPConfig As DrataVia.Library.Services.SOAPConfiguration

            ''' <summary>
            ''' Maps each form field that a parameter is bound to onto that parameter's IsRequired
            ''' flag. The result is Nothing, not an empty dictionary, when there are no parameters.
            ''' </summary>
            Public Overrides ReadOnly Property FieldDependencies As Dictionary(Of String, Boolean)
                Get
                    ' A null Parameters list makes the test Nothing, which If treats as False.
                    If SOAPConfig.Parameters?.Any Then
                        Dim results As New Dictionary(Of String, Boolean)
                        For Each parameter As ServiceParameter In SOAPConfig.Parameters
                            Dim parametervalue As String = DSTools.GetString(parameter.ParameterValue)
                            ' A value starting with "$$" is a field reference. For example,
                            ' "$$CLIENT_ID" yields the key "CLIENT_ID".
                            If (parametervalue.StartsWith("$$")) Then
                                ' Replace removes every "$$" in the raw value, not only the
                                ' prefix.
                                Dim fieldName As String = parameter.ParameterValue.Replace("$$", String.Empty)
                                ' When two parameters reference the same field, the first one's
                                ' IsRequired flag is kept.
                                If Not results.ContainsKey(fieldName) Then results.Add(fieldName, parameter.IsRequired)
                            End If
                        Next
                        Return results
                    End If
                    Return Nothing
                End Get
            End Property

            ''' <summary>
            ''' Creating SOAPConfig here lets the loader and FieldDependencies dereference it
            ''' without null checks.
            ''' </summary>
            Public Sub New()
                Me.SOAPConfig = New SOAPConfiguration
            End Sub

        End Class

        ''' <summary>
        ''' Matches the TYPE attribute that ExportFileConfig writes.
        ''' </summary>
        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "WEBSERVICE"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                Return "Serviço SOAP"
            End Get
        End Property

        Public Overrides ReadOnly Property IsFormsFormulaProvider As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property ConfigControlName As String
            Get
                Return "SOAPServices.ascx"
            End Get
        End Property

        Public Overrides ReadOnly Property Icon As String
            Get
                Return "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAD0AAAA7CAYAAADIO4L0AAAACXBIWXMAAAsTAAALEwEAmpwYAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAinSURBVHgB7VpNbGPVFT7n2SO1M0jjtlTphsYwi3ZVZ1jOIMWZOO2smgw7qlK/pCuqtslUMN3V9rLQkhg2bIidEQtWE2c3ImHiSLAlNiuQgHFgAwKEIzGAFL97+c59P7E9tmM7zyOQ/EnPP+/n3Ht+7rnnfvcRjTHGGGOMMcYYY/yAwPQgkLKT+JyyNCU0U5zk8KGphs86azpQRGVycJSLdRohRqc0FIWSac28wG5DVa2pQqxrzBQohXMxfMWYeAoGScAIcU26rBVt0J1ikUaA8JWGshCaESWgwIbFutTYKZb7ffzMnD3lEK/g5zQUh1F0Lmzlw1M6accoShnLdJhzqqHWThumkTnb1sQZo7yjZyCvRiEgHKXhHVa8KWGrovoa3Q6ncwZX7bjlcBZRk1YN/bNRj/f+IAqnFr+yZhfXaISQsKeQMLinpfHtYsX/zZp3MX7zamc9S4MgZa8g0cUVm+xdoQa+yyFGSA9EaUBYmkt8xc46ispDKyxyMFYxHPYimMqQtZd1lOqa6CI9AAystEDLFBOBwsjO6s0uCiOxcZQKuHePdoprbdfi+Iw5Ub0i499K2VkYIelQH8CzVpTvQi7Gtq7oBl0bdJxbNAQw9y4znlSOziJMM3TFtltukGkrwvvEHIMyqxLKTZ2GMZD0iLaaEl4d3j7fT9vocRKDsmZpvYgoS9IQGFhpFA53EZZxFBV1WPyrCPEMRagS3CBFCSEKmPN6uzCDJ66L4pyy93HsQuG7aPTQeNmDalARgqe8yu0Y4lVEQZPsjGVxAVbPO1K5ibejPO23ixyzTH1gqPAWSMeZ9Mx9hYdUWzCI0qomf5WE9lW7ZDVowX1O5+57RsIztZSDzF2atYtKogDVGbtFCkHx85BzPcJ0wFraLJQ9RfEMl/ScXUN+icu4Uymb7xtObRguex+ZTNt1HIl3UFTM653CQIkpMmsvYEisoO9xdKyGkrXoRKhsNXhfwVhGGTfrJ3D7oXJojX6C545Q11tUczTNQ6UVzOeP9urfaGpvKSgafFftFMKRj5yBsF41ykQoaTFNmVqdaB7GyMIYORkKGDr7/cwmJ3fKLQoGKww0TSLssor1IoUAhO6qDBst3m5tJyFlr3LPn8dvG21eRySWTuVpN5Fwhn5E8MK71u360IlM8M8n52gZR3ziYap//Q1tvf0O/euV181vgZx/9bklSiZ+a/5XPvyYll54laofftIi51buH5S48Ij5nbu5RTffeDu49p+n5ynzl/ngv8j25Rx89mXHfqE+2NRX7a5rgKHmacH85Yu0+sxTRjFB7KGzlP7DE3Qr+/fgnjv/uxEoLJi68Guc+zdNTvwiOCfPz1+6aL7lsH9/uWe70o7IFDndYJa1jlmnd8TQSk//7th7kbklym9uu+fRIenYdOI3NPkr1yBXnn2eLjx9w3hJrs1fevxYDu5rkes9347ap1/QY3++YTwsiEN2AkbsiiNT03fE0ErXPvvCfIv31p9douoHHxvl5BDl4hO/DO7dq75nOi0GEvihLPANsFd9PxgWf7zUbabTRo6P2LmzHe9CeWz3nFJpSLx0a5s2vLEnYb3+3F+N8pMTPx9ETODp4htvYay7RukU4uLZj157ge783w1rMfreu+91lOk4eo96oLfSqJMxFyY6XRIr526W4Nn/GuUP0Anp2Oozf+oYnp0gCvv3HsCD5aqrhIRtJxmSuOTIw+DS7rDomb2tKMKEeKHTtRf/9hSl4RHxzrXMy5R/6By980rWdPb8uZ/CE58H90riOvz6W3rUS3p+1k3PPRHc43tQIDISjz0CT74fnJOwlrwQBnpPWdrQtR0h41SUFq9I2AWdg8dFqcN73xrvT0483HJdsLH9lvlOeqEt99U+dQ0h490ku8uPtygdJnqHN3fPgBLS7lx5nFgkGflhJ0lJkpqc8yFR8SSi4gAKNmf3xefXzXP+UBGk28Z1/d43FBYeSEXmhvzZFgONEqeuyMBhlSylY1j9pBl1rdIgEBgTv9b5FtJedi2UMU4F9+WbZRzeu2cOHmD5oV2CYJrb6+3+0JNJObkMxSQP/goLCNpztkG6X7XL7PCuhvLo2oaSBhowTNRdL4dFASPCxNAJ02bI6Ce8hbxfxerFrRhkGwYkgBDxcK/tCtFZIQZABWNpp8tgQnIw5zKEiyGECirBeFsDsZ0uA7N50tq4n/V9O04OOJfT2hVlTViT2X+qt+w4+DRPFNwVFvzaFVyTSPCaScueVcddCndnZMps6slmXhOrAiPumvZ2hHZqw/H2UZKVXnQG2Po5ObxhQVmxRI44C14rK6ErnbEihHUsrYD32nQJOmzl3F4vqzl7xtLWQttCfo1TS5seO3qsQMCbm9KxKoWQnl10DeqNS8PHtSq7wpJXqPuC4vRKC6Ao6Fnb/4sQ3iKL0+i0jQ4kMY4v0u1CzVzERoCiJqLQgyaVF8JQi2clFIXpaOfNwbhww1qVpaFEFvLIgRPRLV4GEZkEG7uhWJXAwe+TDB9rMAMMVXt7WTuGRoUPqvaVuKLBnG86KIkPjVdbIgJydEMtwussbKqzU0i2y8a5BWwOFmXvTKILbEqFBvT6UCSCl1GL5o94rh98RzJ2ZYFf4FkboSzULSKmHYgCdQI95fHmdTEYZJUGZfpOxZwY9Js1y8UKZoIZVyGOg9GsOmy46/7h7ZpIQlVe2OsztKJpMIS7Py0Y1Vaqy3ZuBgqfohYYej19nyCsyMxWTvsWTxgAHy70LnxUU0eSNE9X/ITKe1uppSwCLoOJvAgiPnfqrdfmVzlkStxZD2UPPHyyv+nNgeCFGdWbh26BDJMztIAMnjbzP3NRRVQuzLcbRvd2ka88Fg3+G0NSgCgLc7huWrJKWYt51lJmnzrh7UTCQJi/Q3hvpRMeyHtk5o0hTUlPIaGg4vj2t2YPZcMPHalo1hUkmcogbyONMcYYY4wxxhhj/OjxPcO5+SbprYlqAAAAAElFTkSuQmCC"
            End Get
        End Property

        ''' <summary>
        ''' Tells the host which config class to instantiate and cast for this provider.
        ''' </summary>
        Public Overrides Function GetConfigObjectType() As Type
            Return GetType(SOAPServiceConfig)
        End Function

        ''' <summary>
        ''' Builds a config from a DATASOURCE node. The NAME, TYPE and URL attributes are required;
        ''' each optional attribute is applied only when present.
        ''' </summary>
        Public Overrides Function LoadConfigFromFile(configNode As XmlNode) As DataSourceConfig
            ' "(" is replaced with "_" before ClearString, and the result is upper-cased to form
            ' the identifier that ConvertToDataset later uses as the table name.
            Dim ssconfig As New SOAPServiceConfig With {
                .Identifier = DrataVia.Library.Text.ClearString(configNode.Attributes("NAME").Value.Replace("(", "_")).ToUpper,
                .Provider = configNode.Attributes("TYPE").Value,
                .Title = configNode.Attributes("NAME").Value
            }
            ssconfig.SOAPConfig.Endpoint = configNode.Attributes("URL").Value
            ' The method name is the title up to one character before the last "(". Example:
            ' "GetItems (list)" has "(" at 9, so Substring(0, 8) gives "GetItems". NAME must
            ' contain "(" after at least one character, or Substring throws.
            ssconfig.SOAPConfig.MethodName = ssconfig.Title.Substring(0, ssconfig.Title.LastIndexOf("(") - 1).Trim
            ' A FORMULA subtype overrides the provider read from TYPE. ExportFileConfig turns this
            ' back into SUBTYPE="FORMULA".
            If (configNode.Attributes("SUBTYPE") IsNot Nothing AndAlso
                configNode.Attributes("SUBTYPE").Value.Equals("FORMULA", StringComparison.InvariantCultureIgnoreCase)) Then
                ssconfig.Provider = "FORMULAS"
            End If
            If configNode.Attributes("AUTHENTICATIONMODE") IsNot Nothing Then
                ' The attribute must be numeric; CShort throws on any other text. ExportFileConfig
                ' writes the same number back with CInt.
                ssconfig.SOAPConfig.AuthenticationType = CShort(configNode.Attributes("AUTHENTICATIONMODE").Value)
                ' Credentials are kept only for Basic and WSSE; for other modes a CREDENTIAL
                ' attribute is ignored.
                If ssconfig.SOAPConfig.AuthenticationType = ServiceAuthenticationType.Basic OrElse
                   ssconfig.SOAPConfig.AuthenticationType = ServiceAuthenticationType.WSSE Then
                    If configNode.Attributes("CREDENTIAL") IsNot Nothing AndAlso
                       (Not String.IsNullOrWhiteSpace(configNode.Attributes("CREDENTIAL").Value)) Then
                        ssconfig.SOAPConfig.Credentials = configNode.Attributes("CREDENTIAL").Value
                    End If
                End If
            End If
            If configNode.Attributes("USERAGENT") IsNot Nothing Then
                ssconfig.SOAPConfig.UserAgent = configNode.Attributes("USERAGENT").Value
            End If
            If configNode.Attributes("NIVELXML") IsNot Nothing Then
                ssconfig.SOAPConfig.XMLLevel = configNode.Attributes("NIVELXML").Value
            End If
            If configNode.Attributes("PARAMETERS") IsNot Nothing AndAlso
               (Not String.IsNullOrWhiteSpace(configNode.Attributes("PARAMETERS").Value)) Then
                Dim params As New List(Of ServiceParameter)
                ' Parameters are separated by ';' and fields by 'þ'. Values containing either
                ' character would shift the fields on reload.
                Dim paramList As String() = configNode.Attributes("PARAMETERS").Value.Split(";"c)
                For Each paramitem As String In paramList
                    ' Each item must have at least five fields, as ExportFileConfig writes: name,
                    ' type, flag, value, test value. Fields 1 and 2 are not read here.
                    Dim paramsplit As String() = paramitem.Split("þ"c)
                    Dim newParam As New ServiceParameter With {
                        .ParameterName = paramsplit(0),
                        .ParameterValue = paramsplit(3),
                        .TestValue = paramsplit(4)
                    }
                    params.Add(newParam)
                Next
                ' Parameters stays at its default unless at least one item was parsed.
                If params.Any Then ssconfig.SOAPConfig.Parameters = params
            End If
            ' The XmlNode indexer returns the first RETURNVALUES child element or Nothing. A
            ' missing or empty element makes the condition False.
            If configNode("RETURNVALUES")?.HasChildNodes Then
                Dim rets As New List(Of DataSourceReturn)
                For Each retnode As XmlNode In configNode("RETURNVALUES").ChildNodes
                    ' NAME fills both AccessPath and Name; ExportFileConfig writes AccessPath back
                    ' as NAME.
                    Dim newReturnValue As New DataSourceReturn With {
                        .AccessPath = retnode.Attributes("NAME").Value,
                        .Name = retnode.Attributes("NAME").Value
                    }
                    rets.Add(newReturnValue)
                Next
                If rets.Any Then ssconfig.ReturnValues = rets
            End If

            Return ssconfig
        End Function

        ''' <summary>
        ''' Rewrites each parameter value in place through DSTools.UpdateParamDefinition using the
        ''' given controls and mappings, then returns the same config instance.
        ''' </summary>
        Public Overrides Function UpdateConfigParams(baseconfig As DataSourceConfig, controlConfigs As IEnumerable(Of Lorvavex.Forms.Structs.ControlConfig), controlMappings As Dictionary(Of String, String)) As DataSourceConfig
            With CType(baseconfig, SOAPServiceConfig)
                If .SOAPConfig.Parameters?.Any Then
                    For Each parameter As ServiceParameter In .SOAPConfig.Parameters
                        parameter.ParameterValue = CStr(DSTools.UpdateParamDefinition(parameter.ParameterValue, controlConfigs, controlMappings))
                    Next
                End If
            End With
            Return baseconfig
        End Function

        ''' <summary>
        ''' Writes the config back in the attribute layout LoadConfigFromFile reads, so a saved
        ''' source reloads with the same settings.
        ''' </summary>
        Public Overrides Function ExportFileConfig(dsConfig As DataSourceConfig, formConfig As FormularioConfig) As XElement
            With CType(dsConfig, SOAPServices.SOAPServiceConfig)
                Dim root As New XElement("DATASOURCE")
                root.Add(New XAttribute("TYPE", "WEBSERVICE"))
                ' Restores the SUBTYPE that LoadConfigFromFile turned into the FORMULAS provider.
                If dsConfig.Provider = "FORMULAS" Then
                    root.Add(New XAttribute("SUBTYPE", "FORMULA"))
                End If
                root.Add(New XAttribute("NAME", .Title))
                root.Add(New XAttribute("AUTHENTICATIONMODE", CInt(.SOAPConfig.AuthenticationType).ToString()))
                root.Add(New XAttribute("CREDENTIAL", .SOAPConfig.Credentials))
                root.Add(New XAttribute("URL", .SOAPConfig.Endpoint))
                root.Add(New XAttribute("USERAGENT", .SOAPConfig.UserAgent))
                root.Add(New XAttribute("NIVELXML", .SOAPConfig.XMLLevel))
                If .SOAPConfig.Parameters?.Any Then
                    Dim sb As New StringBuilder
                    For Each parameter As ServiceParameter In .SOAPConfig.Parameters
                        If sb.Length > 0 Then sb.Append(";")
                        ' Type and flag are always written as "System.String" and "0"; the loader
                        ' skips both fields.
                        sb.Append($"{parameter.ParameterName}þSystem.Stringþ0þ{parameter.ParameterValue}þ{parameter.TestValue}")
                    Next
                    root.Add(New XAttribute("PARAMETERS", sb.ToString))
                Else
                    ' An empty attribute reloads as no parameters, because the loader skips
                    ' whitespace values.
                    root.Add(New XAttribute("PARAMETERS", String.Empty))
                End If
                Dim returnValues As New XElement("RETURNVALUES")
                If .ReturnValues?.Any Then
                    Dim providerName As String = .Title
                    ' The owner is the title cut at the first "(" and trimmed, so "GetItems
                    ' (list)" becomes "GetItems". Titles without "(" are used whole.
                    If providerName.Contains("(") Then providerName = providerName.Substring(0, providerName.IndexOf("(")).TrimEnd()
                    For Each [return] As DataSourceReturn In .ReturnValues
                        Dim child As New XElement("RETURNVALUE")
                        child.Add(New XAttribute("NAME", [return].AccessPath))
                        child.Add(New XAttribute("OWNER", providerName))
                        returnValues.Add(child)
                    Next
                End If
                ' RETURNVALUES is always written, even when empty.
                root.Add(returnValues)

                Return root
            End With
        End Function

        ''' <summary>
        ''' The service endpoint is reported as the source's external dependency.
        ''' </summary>
        Public Overrides Function GetExternalDependency(dsConfig As Structs.DataSourceConfig) As String
            Return CType(dsConfig, SOAPServices.SOAPServiceConfig).SOAPConfig.Endpoint
        End Function

        ''' <summary>
        ''' Resolves the parameters, calls the service and converts a successful reply. A failed
        ''' status returns Nothing.
        ''' </summary>
        Public Overrides Function RunDataSource(dsConfig As DataSourceConfig, formValues As IFormsDataObject, loadedTexts As Dictionary(Of String, String), overridenFiles As Dictionary(Of String, String)) As DataSet
            With CType(dsConfig, SOAPServices.SOAPServiceConfig)

                ' The case-insensitive suffix match turns any absolute URL for this service path
                ' into the site-relative path.
                If .SOAPConfig.Endpoint.ToLower.EndsWith("/wfcontent/webservices/selberaformulas.asmx") Then
                    .SOAPConfig.Endpoint = "/WFContent/WebServices/SelbeRaFormulas.asmx"
                End If

                If .SOAPConfig.Parameters?.Any Then
                    ' Parameter values are overwritten in place with their resolved values, so
                    ' after this call the config holds those values instead of the original
                    ' definitions.
                    For Each param As ServiceParameter In .SOAPConfig.Parameters
                        param.ParameterValue = DSTools.GetParamValue(param.ParameterValue, formValues, loadedTexts)
                    Next
                End If
                ' The client is built from the same SOAPConfig object, so it sees the endpoint and
                ' parameter changes made above.
                Dim soap As New DrataVia.Library.Services.SOAPServices(.SOAPConfig)
                Dim soapEx As ServiceReturn = soap.ExecuteService(False)
                If soapEx.IsSuccessStatusCode Then
                    Return ConvertToDataset(soapEx.ReturnContent, .Identifier)
                End If
            End With
            Return Nothing
        End Function

#Region "DATASET CONVERSION METHODS"

        ''' <summary>
        ''' Picks one of three shapes from the runtime type. A simple value becomes one table with
        ''' one column and one row, both named by the identifier. An array of simple values becomes
        ''' one row per element in an "items" column. An object, or an array of objects, becomes a
        ''' main table plus sub-tables built by CreateDataTables and filled by LoadDataTables.
        ''' </summary>
        Private Function ConvertToDataset(execReturn As Object, identifier As String) As DataSet
            Dim newDataset As New DataSet
            If Not DrataVia.Library.Objects.IsObjectType(execReturn.GetType) Then
                Dim dt As New DataTable(identifier)
                dt.Columns.Add(identifier, execReturn.GetType)
                Dim newRow As DataRow = dt.NewRow
                newRow(identifier) = execReturn
                dt.Rows.Add(newRow)
                DSTools.AppendTable(newDataset, dt)
            Else
                If execReturn.GetType.IsArray Then
                    Dim elementType As Type = execReturn.GetType.GetElementType
                    If Not DrataVia.Library.Objects.IsObjectType(elementType) Then
                        Dim dt As New DataTable(identifier)
                        dt.Columns.Add("items", elementType)
                        For Each value As Object In CType(execReturn, IEnumerable)
                            Dim newRow As DataRow = dt.NewRow
                            newRow("items") = value
                            dt.Rows.Add(newRow)
                        Next
                        DSTools.AppendTable(newDataset, dt)
                    Else
                        ' The schema is taken from the first element alone, so the array must hold
                        ' at least one element and every element is read against that schema.
                        Dim enumerator As IEnumerator = CType(execReturn, IEnumerable).GetEnumerator()
                        enumerator.MoveNext()
                        Dim item As Object = enumerator.Current
                        CreateDataTables(newDataset, identifier, item)
                        ' Each element adds one main-table row and its own sub-collection rows to
                        ' the sub-tables.
                        For Each row As Object In CType(execReturn, IEnumerable)
                            LoadDataTables(newDataset, row)
                        Next
                    End If
                Else
                    CreateDataTables(newDataset, identifier, execReturn)
                    LoadDataTables(newDataset, execReturn)
                End If
            End If
            Return newDataset

        End Function

        ''' <summary>
        ''' This method does the following:
        ''' 1) Analyzes the base object properties
        ''' 2) Creates the appropriate datatables (one for the main body and one for each subobject)
        ''' </summary>
        Private Sub CreateDataTables(ByRef ds As DataSet, identifier As String, baseObj As Object)
            Dim dt As New DataTable(identifier)
            ' Property names containing "[" describe members of a sub-collection. All other names
            ' become main-table columns.
            Dim mainProperties As Dictionary(Of String, Type) = DrataVia.Library.Objects.GetPropertyList(baseObj)
            'ADD THE COLUMN VALUES FOR THE MAIN DATATABLE
            For Each propertyName As String In (From p In mainProperties Where Not p.Key.Contains("[") Select p.Key)
                Dim propertyType As Type = mainProperties(propertyName)
                ' Nullable types are unwrapped because DataColumn does not accept Nullable(Of T).
                propertyType = If(Nullable.GetUnderlyingType(propertyType), propertyType)
                dt.Columns.Add(propertyName, propertyType)
            Next
            'ADD THE MAIN DATATABLE TO THE DATASET
            DSTools.AppendTable(ds, dt)

            'CREATE THE SUBTABLES
            Dim subTableNames As String() = (From p In mainProperties Where p.Key.Contains("[") Select DrataVia.Library.Text.GetEnclosedContent(p.Key, "[", "]", 0, False)).Distinct.ToArray
            'IF WE HAVE SUBTABLES TO PROCESS THEN LET"S CREATE THEM
            If subTableNames IsNot Nothing AndAlso subTableNames.Any Then
                For Each tablename As String In subTableNames
                    ' Sub-tables are named "identifier|name". AppendRowsToDataTable splits on "|"
                    ' to find the collection property that feeds them.
                    Dim subTable As New DataTable($"{identifier}{"|"}{tablename}")
                    'ADD THE COLUMNS APPROPRIATE TO THIS TABLE 
                    For Each subTableColumn In (From p In mainProperties Where p.Key.Contains($"[{tablename}]") Select p)
                        Dim propertyType As Type = subTableColumn.Value
                        propertyType = If(Nullable.GetUnderlyingType(propertyType), propertyType)
                        'SINCE WE CAN HAVE NEGAVITE RECORDS, WE USE THIS TO KEEP FROM HAVING EMPTY COLUMN NAMES
                        If subTableColumn.Key.Length > subTableColumn.Key.LastIndexOf("]") + 2 Then
                            subTable.Columns.Add(subTableColumn.Key.Substring(subTableColumn.Key.LastIndexOf("]") + 2), propertyType)
                        Else
                            subTable.Columns.Add(subTableColumn.Key.Replace("[", String.Empty).Replace("]", String.Empty), propertyType)
                        End If
                    Next
                    DSTools.AppendTable(ds, subTable)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Offers the same object to every table in the dataset. Each table then takes the rows
        ''' that match its own shape.
        ''' </summary>
        Private Sub LoadDataTables(ByRef ds As DataSet, baseObj As Object)
            'ADD DATA TO THE EXISTING TABLES
            For Each dt As DataTable In ds.Tables
                AppendRowsToDataTable(dt, baseObj)
            Next
        End Sub

        Private Sub AppendRowsToDataTable(dt As DataTable, baseObj As Object)
            Try
                ' A table with exactly one column takes a simple value, or each element of an
                ' array value, in that column. Objects are read by property name below.
                If dt.Columns.Count = 1 AndAlso (baseObj.GetType.IsArray OrElse Not DrataVia.Library.Objects.IsObjectType(baseObj.GetType)) Then
                    'WE HAVE TO PUT THE DATA INTO THE FIRST AND ONLY COLUMN
                    Dim columnName As String = dt.Columns(0).ColumnName
                    If baseObj.GetType.IsArray Then
                        For Each item In CType(baseObj, IEnumerable)
                            Dim dr As DataRow = dt.NewRow
                            dr(columnName) = item
                            dt.Rows.Add(dr)
                        Next
                    Else
                        Dim dr As DataRow = dt.NewRow
                        dr(columnName) = baseObj
                        dt.Rows.Add(dr)
                    End If
                Else
                    ' For a sub-table, the part after "|" names a collection property on the
                    ' object. Each element is appended by recursion, and the recursive call then
                    ' reads the columns from the element itself.
                    If dt.TableName.Contains("|") AndAlso baseObj.GetType.GetProperty(dt.TableName.Substring(dt.TableName.IndexOf("|") + 1)) IsNot Nothing Then
                        Dim propInfo As PropertyInfo = baseObj.GetType.GetProperty(dt.TableName.Substring(dt.TableName.IndexOf("|") + 1))
                        Dim baseproperty As Object = propInfo.GetValue(baseObj)
                        ' A null collection throws inside the Try and ends up in the error log.
                        For Each item In CType(baseproperty, IEnumerable)
                            AppendRowsToDataTable(dt, item)
                        Next
                    Else
                        Dim dr As DataRow = dt.NewRow
                        For Each dc As DataColumn In dt.Columns
                            'WE ARE PROCESSING THE DATAROW MAIN BODY
                            Dim propertyValue As Object = GetPropertyValue(dc.ColumnName, baseObj)
                            ' Missing or null values are skipped, so those cells keep the column
                            ' default.
                            If propertyValue IsNot Nothing Then
                                dr(dc.ColumnName) = propertyValue
                            End If
                        Next
                        dt.Rows.Add(dr)
                    End If
                End If
            Catch ex As Exception
                ' Errors are logged and not rethrown. Rows added before the failure stay in the
                ' table, and the remaining tables are still processed.
                Events.Raise(EventTypes.Error, "RESTServices.AppendRowsToDataTable", $"ADING DATA TABLE [{dt.TableName}] {vbNewLine}- ERROR:{ex}", EventCodes.SOAPServices, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Follows a dotted path by reflection, one segment per call. Example: "Address.City" reads
        ''' Address, then City on that object. A missing property or a null object at any step
        ''' returns Nothing.
        ''' </summary>
        Private Function GetPropertyValue(propertyName As String, baseObject As Object) As Object
            If propertyName.Contains(".") Then
                'WE HAVE (AT LEAST) ONE SUB-OBJECT FOR THE CURRENT BASEOBJECT
                Dim nextObjectName As String = propertyName.Substring(0, propertyName.IndexOf("."))
                ' GetProperty matches names case-sensitively, so column names must match property
                ' names exactly.
                Dim pInfo As PropertyInfo = baseObject.GetType.GetProperty(nextObjectName)
                If pInfo Is Nothing Then Return Nothing
                'CONTINUE WITH LABEL UNTIL WE GET THE CORRECT VALUE
                Dim nextObject As Object = pInfo.GetValue(baseObject)
                If nextObject Is Nothing Then Return Nothing
                Return GetPropertyValue(propertyName.Substring(propertyName.IndexOf(".") + 1), nextObject)
            Else
                'WE HAVE REACHED A SIMPLE PROPERTY LET'S RETURN IT
                Dim pInfo As PropertyInfo = baseObject.GetType.GetProperty(propertyName)
                If pInfo IsNot Nothing Then
                    Return pInfo.GetValue(baseObject)
                Else
                    Return Nothing
                End If
            End If
        End Function

#End Region

    End Class
#End Region

End Namespace
