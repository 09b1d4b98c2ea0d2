' Provides a form data source that calls a REST service and turns its JSON reply into a DataSet.
' Settings travel as XML: LoadConfigFromFile and DeserializeConfig read a DATASOURCE node into a
' RESTServiceConfig, and ExportFileConfig with SerializeToString write the same shape back, so the
' two sides must stay in step. At run time RunDataSource resolves parameter values from the form,
' calls the service and hands the body to ConvertToDataset. That method builds the table schema
' from the JSON shape in CreateDataTables and AppendColumnsToTable, then fills every table from
' the root object in LoadDataTables, so the schema must exist before loading starts.
Imports Newtonsoft.Json.Linq
Imports DrataVia.Library.Services
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace DataSources
Public Class RESTServices
    Inherits DataSourceProvider

#Region "[Constructors]"
    ''' <summary>
    ''' Configuration kept per data source; RESTConfig is set only when the source node has a CONFIG
    ''' child.
    ''' </summary>
    <Serializable>
    Public Class RESTServiceConfig
        Inherits DataSourceConfig

        Public Property RESTConfig As RESTConfiguration

        Public Overrides ReadOnly Property FieldDependencies As Dictionary(Of String, Boolean)
            Get
                ' Returns Nothing, not an empty dictionary, when there are no parameters, and an
                ' empty dictionary when parameters exist but none is linked to a field.
                If RESTConfig.Parameters?.Any Then
                    Dim lstDependencies As New Dictionary(Of String, Boolean)
                    For Each sp As ServiceParameter In RESTConfig.Parameters
                        ' A value starting with "$$" links the parameter to a form field, so
                        ' "$$txtCity" gives the key "txtCity"; Replace strips every "$$" in the
                        ' value, not only the prefix.
                        If DSTools.GetString(sp.ParameterValue).StartsWith("$$") Then
                            Dim linkedControl As String = sp.ParameterValue.Replace("$$", String.Empty)
                            ' When two parameters link the same field, the IsRequired flag of the
                            ' first one is kept.
                            If Not lstDependencies.ContainsKey(linkedControl) Then
                                lstDependencies.Add(linkedControl, sp.IsRequired)
                            End If
                        End If
                    Next

                    Return lstDependencies
                End If
                Return Nothing
            End Get
        End Property
    End Class

#End Region
    Public Overrides ReadOnly Property Identifier As String
        Get
            ' Matches the TYPE attribute that ExportFileConfig writes for this source.
            Return "REST"
        End Get
    End Property

    Public Overrides ReadOnly Property Title As String
        Get
            Return "Serviço REST"
        End Get
    End Property

    Public Overrides ReadOnly Property IsFormsFormulaProvider As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigControlName As String
        Get
            Return "RESTServices.ascx"
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As String
        Get
            Return "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAD0AAAA7CAYAAADIO4L0AAAACXBIWXMAAAsTAAALEwEAmpwYAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAiXSURBVHgB7VpNbBvHFX4zZIs2MWAGCZBeElFt0fhUMcnNDSDaotKcItm9tIeWK6GHBmhBKc3PrSR7amOnkppDc6m5THrIqRZvtfVHAanRm8hbCjQV1V5qwIEpwE0CmDuT783uMqRIkVxy6fjAD5C4P7Oz8837mTfvLdEEE0wwwQQTTDDBQwRB40bSitHXaFEqSuDsrBb4FRRr3tdUw/+6JtrHb4W27TKNGeMhzUSjZKHzBUEiiStHQlNZC10TwpBsQmuKkxYxXE+A+CzOa4J0WTmUp7JdozEgXNIu2QyIroBEHWSKX28o+/MAg4/MWYtaikVoQBozYo+DfHikU1ZSaFEQkjvVeWfLtmkUvGTFpSNyTF6RzkHt8xQSwiGdslYkiTUMcEM5GGDZrlNYcMnvQe2reruwSA8FUlZWppbuslrSOAHyFBKCS3reStCWXTHHTFgIC+p3qXltECQhvQhl8fYjxY6NPfgD8No+ZKDWsFupxZ537BKO6AuBCDOi8NhCLMIHxCNaWDCNPQkToQeEKAVHjKDKGGgOEn6W/naKZ2XHRpTRDVo96X2lxnImqOrsFCxznlqqCUWD+YGUlcO7s5p0BUtcERqyTgERTNIeBDstEnmoZUzOWQWzVLUPLIuBXcdfTESgGckWe8RkaCEWSGjbv4TB39WSYoO9mxY0iU0hRNWLAQIjGOmoG1hASnFNapaJ4ey4zVunrDWj9kJfcBr6EpawfRkVhyJl7eHvgFUZg91oXdKwxJVAJN0xeRcti3wHiYkzfQgR01G1ijW8ggmYbU4omwf7mwEQzJHx8tEQhzgCSbGhGmr95PLEtqm1yGgHqu/di0K6CsPm51SD7I4lDWRFFBoBzUHUtoFR1RG2JjG7ab4NM7pADapIRHmtz4vU0gF+4q1EVMO8t0ahkSY3YnIcKvdaizGYPZaeCmhvMrW8AglaHJtz2OpIvQ77T3qTeAFN6vD6a4jfY1pRCbNRjsIp4jzu3KdNmNIBnu27no8l9pZzFpM9q3bsJQoBnkSPdENbkLbr5aEFIE5mMliyMAUZEdlBls/+pNmmBnQyzU45bgYggSKNCk0z8AMrcHa8YSm2v0dkjElIncc7M7hUQ7uNfmt+X9K8nOBn6uT1qScf72h7dPuT5nHs0Ufo7JlvUjcc3/uM6v//tK2v+JNPUPXj/3ZcPw0n+/ABQvvOdiFJPTA06X//5UrHoGr/u0P59zfpvZu3KP3iC3Tt9eWufebfK9Fv3y/RzHeeouu5X9HUt55o3ive+JBeffcDqt/7lHauvkHJmXNd+9iv/pMuvvb7rvewhm/qbfsSncaJQkQcgy+8/nOKnXmkb1tu00rYl1r6hy/Qb376Mo0CmMNjve+PCBuSicwvt836y+efbWtz8ddvmTb+ny9ln/Dl7Dv0+OIvqXjz7+actYQx95r73PKVax19nSZlhqLe0d0wYWgbHoPEZr//DC20ED2GasbOPNo8z0Jyh7fP0zGk+eqfPjDX2H59/OGVn6CPc0a1WfVHRAUOL9erwciSXvjBc7T79puUufyiOa/dvkOlWwdtbWYT58iC2i6cf655jW12+cqf4fzuGLPI/Gje9LMLOzaB6ZCAkzrut2T1ljSHdZrO9mrCJNkbTsH78vHzv8h1tCne/BBO7hND1Ad793L1I6pduWM8N6v07MwzZgL+Clt//pUcjQs9Jc3pHx5frzblyke0BIkxePAz336qo03xxi1jx3+8vtW8xhrCK8Du1TeN12cbLd5wbTrx3adpnOgpaeHFtf3Ay0f14//AOT1N2Z8tgMBbbfd3336j7Zztliegfu/HxouzWrOW8KQxKuhrnOht02LAPS5ge553FusqO7Z+MDZ91bVphk+YJ/By7h0aJ0aIyNxBskf2bfXkNf/8JFqfYcx6AQiruT8Jp73vtPs+QonIeFelhMiiaU0KVcKOZw2+tSpbkgAMhTgYnbHj2xBSB0sfdYFSeKcQFX5nsAep7uzYm72a9F2nHUmcyolJqUpm4z9vId0jCkoj28GlGE7z7No2NCKD85LeKYSS60J/OaHwzt0R8+dd0Jc0PPga71F5v8qpHrpPZfUNPS3vixUpiHdgdQcmjS3dKmdFNLchkwdLIwWU5EwntoBFCjp4gdKOpAUc2ae2cSsqiaCZ1P5bS86AMhn4Hq9xrK3i4BXoeDKw113kDT+nk6CatiC1r5VIEA9e600kFVa7DpyfZ41xUMDzsx6IEaBRB9Aoi3YKxS5k3fIRj2e7ECgv0D8MxSyqOeuSFDKutq+teymjA5Wy9pHCqSHNcwD1P5JRXWsgU4LsB4SkanAmX9rVS9Y6P4MJLLVJhfNpGDgIV73RzKBfd0J5nwwtge+YVl+S5Xz5ChKLabCsEQXb5/sYKnPienRdwMCmSUqttq71zZDIk9mUiygFRURGar3U8CfCm1BsDcuQIlI+YtVMtA9IH3nyHFJR6w3EN5gwi4aQ9HCxt0COjCXEMz6od8Waj0zmdPNUsLfX+Uar5JFDV5gEEI5LJAPbCDMQU0ODFhuK4qwhKqrdPXMyWMlnqF2W2nKT9Ma2Bi3Wwc6Voimkca9DLKzOcYeL8CeB5QbqvKlO6wfSNs4VWgBtq9EQiNAoqFU+H7Sp/l6iEmHbhRi5nMPEkd14l4LAJWzy5tCC39G/KnU5najqPfsf9JUgoIoFxtxSGlnRu3CUORoRoaWA5fzSIcKy8D+bcJenrOu0RL7DzodAaDkyU71EPQclHF6asqFIHrlsLImHIJzkMlEYhBmhJ/sj85aluaqoTI2Ko6qNoLVrSDbtBR4UlnRbMbZPqsyXCSjkaa4yctFdmIJbFRFWpW3LytEbVz+R1Oew1XNy+5zG7Vr3CgEP5DuySAT1KKio+WwKBL3vyHi7yoSOBSfz+FMq7M5MjD8GohNMMMEEE0wwwQQPLb4AscLlOb0lGLkAAAAASUVORK5CYII="
        End Get
    End Property

    Public Overrides Function GetConfigObjectType() As Type
        Return GetType(RESTServiceConfig)
    End Function

    Public Overrides Function LoadConfigFromFile(ByVal configNode As System.Xml.XmlNode) As DataSourceConfig
        ' Identifier is derived from NAME with "(" turned into "_" before ClearString and
        ' upper-casing, while Title keeps NAME verbatim; ExportFileConfig later writes Title back
        ' as NAME.
        Dim dsConfig As New RESTServiceConfig With {.Identifier = DrataVia.Library.Text.ClearString(configNode.Attributes("NAME").Value.Replace("(", "_")).ToUpper, .Provider = configNode.Attributes("TYPE").Value, .Title = configNode.Attributes("NAME").Value}
        If configNode.SelectSingleNode("CONFIG") IsNot Nothing Then
            ' The inner XML of CONFIG is the RestApi document that SerializeToString produces.
            dsConfig.RESTConfig = DeserializeConfig(configNode.SelectSingleNode("CONFIG").InnerXml)
        End If

        'RETURNVALUES - Nós processados para montar os dataobjects passados para o form
        Dim lstReturns As List(Of DataSourceReturn)
        If configNode("RETURNVALUES")?.HasChildNodes Then
            lstReturns = New List(Of DataSourceReturn)
            For Each rvNode As System.Xml.XmlNode In configNode("RETURNVALUES").ChildNodes
                ' AccessPath keeps the raw attribute, while Name goes through CleanName, which
                ' drops the first "__" segment and joins the rest with dots.
                Dim rv As New DataSourceReturn With {.AccessPath = rvNode.Attributes("NAME").Value, .Name = CleanName(rvNode.Attributes("NAME").Value)}

                lstReturns.Add(rv)
            Next

            ' ReturnValues stays unset when the node yields no return values.
            If lstReturns.Any Then
                dsConfig.ReturnValues = lstReturns
            End If
        End If

        Return dsConfig
    End Function

    Public Overrides Function UpdateConfigParams(ByVal baseconfig As DataSourceConfig, ByVal controlConfigs As IEnumerable(Of ControlConfig), ByVal controlMappings As Dictionary(Of String, String)) As DataSourceConfig
        ' Rewrites each parameter definition in place through DSTools.UpdateParamDefinition and
        ' returns the same object that came in, so the caller's config is changed as well.
        Dim rsConfig As RESTServiceConfig = CType(baseconfig, RESTServiceConfig)

        'Parameters
        If rsConfig.RESTConfig.Parameters?.Any Then
            For Each sp As ServiceParameter In rsConfig.RESTConfig.Parameters
                sp.ParameterValue = DSTools.UpdateParamDefinition(sp.ParameterValue, controlConfigs, controlMappings)
            Next
        End If

        Return baseconfig
    End Function

    Private Function CleanName(ByVal basename As String) As String
        ' Turns "__" into "þ" first because Split takes one character; a name that already holds
        ' "þ" splits there too. Example: "ORDERS__customer__name" gives the tokens ORDERS,
        ' customer and name, and the result "customer.name".
        Dim lstTokens As String() = basename.Replace("__", "þ").Split("þ")
        If lstTokens.Length > 1 Then
            Dim retName As String = String.Empty
            ' Starting at 1 drops the first segment; blank segments from runs such as "____" are
            ' skipped, so "ORDERS__" returns an empty string.
            For i As Integer = 1 To UBound(lstTokens)
                If Not String.IsNullOrWhiteSpace(lstTokens(i)) Then
                    If Not String.IsNullOrWhiteSpace(retName) Then
                        retName = String.Format("{0}.{1}", retName, lstTokens(i))
                    Else
                        retName = lstTokens(i)
                    End If
                End If
            Next

            Return retName
        Else
            ' A name with no "__" is returned unchanged.
            Return basename
        End If
    End Function

    Private Function DeserializeConfig(ByVal serCfg As String) As RESTConfiguration
        Dim cfg As New RESTConfiguration
        Dim xmlDoc As New Xml.XmlDocument
        ' LoadXml throws on malformed text, and nothing here catches it.
        xmlDoc.LoadXml(serCfg)

        ' GetElementsByTagName searches at any depth, and its indexer yields Nothing when no
        ' element matches, so each ?. leaves the field at its default; the first match in document
        ' order wins.
        cfg.Title = xmlDoc.GetElementsByTagName("Name")(0)?.InnerText
        cfg.Endpoint = xmlDoc.GetElementsByTagName("Url")(0)?.InnerText

        'Headers
        Dim lstHeaders As Xml.XmlNodeList = xmlDoc.GetElementsByTagName("Headers")(0)?.ChildNodes
        If lstHeaders IsNot Nothing AndAlso lstHeaders.Count > 0 Then
            ' Each header child is deserialized on its own from its OuterXml by
            ' ReadSerializedParam.
            cfg.Headers = lstHeaders.Cast(Of Object).Select(Function(h As Xml.XmlNode) ReadSerializedParam(h.OuterXml)).ToArray
        End If

        'Parameters
        Dim lstParams As Xml.XmlNodeList = xmlDoc.GetElementsByTagName("Parameters")(0)?.ChildNodes
        If lstParams IsNot Nothing AndAlso lstParams.Count > 0 Then
            cfg.Parameters = lstParams.Cast(Of Object).Select(Function(p As Xml.XmlNode) ReadSerializedParam(p.OuterXml)).ToArray
        End If

        'AttachErrorResponse 
        Dim sAttachError As String = xmlDoc.GetElementsByTagName("AttachErrorResponse")(0)?.InnerText
        If sAttachError IsNot Nothing Then
            ' CBool accepts True/False or numeric text and throws on anything else. The
            ' AttachErrorResponse element maps to ThrowErrorOnException, and SerializeToString
            ' maps it back the same way.
            cfg.ThrowErrorOnException = CBool(sAttachError)
        End If

        'Method
        Dim sMethod As String = xmlDoc.GetElementsByTagName("Method")(0)?.InnerText
        If sMethod IsNot Nothing Then
            cfg.Method = sMethod
        End If

        'ContentType
        Dim sContentType As String = xmlDoc.GetElementsByTagName("ContentType")(0)?.InnerText
        If sContentType IsNot Nothing Then
            cfg.ContentType = sContentType
        End If

        'Content
        Dim sContent As String = xmlDoc.GetElementsByTagName("Content")(0)?.InnerText
        If sContent IsNot Nothing Then
            cfg.Content = sContent
        End If

        'Accept
        Dim sAccept As String = xmlDoc.GetElementsByTagName("Accept")(0)?.InnerText
        If sAccept IsNot Nothing Then
            cfg.AcceptedReturnFormat = sAccept
        End If

        Return cfg
    End Function

    Private Function ReadSerializedParam(ByVal serializedValue As String) As ServiceParameter
        ' A new serializer is built on each call, which runs once for every header and parameter.
        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(RestApi.ParamInfo))
        Dim sr As IO.StringReader = New IO.StringReader(serializedValue)
        Dim value As RestApi.ParamInfo = DirectCast(serializer.Deserialize(sr), RestApi.ParamInfo)

        ' A non-blank Context takes precedence over Value, undoing GetParamValue: a "%"-prefixed
        ' value saved as Context comes back unchanged as ParameterValue.
        Return New ServiceParameter With {.ParameterName = value.Key, .TestValue = value.TestValue, .ParameterValue = If(String.IsNullOrWhiteSpace(value.Context), value.Value, value.Context)}
    End Function

    Public Overrides Function ExportFileConfig(ByVal dsConfig As DataSourceConfig, ByVal formConfig As Objects.FormularioConfig) As System.Xml.Linq.XElement
        Dim cfg As RESTServiceConfig = CType(dsConfig, RESTServiceConfig)

        'XML da SOURCE
        Dim source As New XElement("DATASOURCE")
        source.Add(New XAttribute("TYPE", "REST"))
        source.Add(New XAttribute("NAME", cfg.Title))

        'RETURNVALUES - Nós processados para montar os dataobjects passados para o form
        Dim erNode As New XElement("RETURNVALUES")
        ' The RETURNVALUES element is always written, and stays empty when there are no return
        ' values.
        If cfg.ReturnValues?.Any Then
            Dim sOwner As String = cfg.Title
            ' This cuts the title before "(" and trims the trailing spaces, so "Orders (open)"
            ' gives "Orders".
            If sOwner.Contains("(") Then
                sOwner = sOwner.Substring(0, sOwner.IndexOf("(")).TrimEnd()
            End If

            For Each dsField In cfg.ReturnValues
                Dim fNode As New XElement("RETURNVALUE")
                ' Dots in the access path become "__", the separator CleanName splits on when the
                ' file is loaded again; "customer.name" is written as "customer__name".
                fNode.Add(New XAttribute("NAME", dsField.AccessPath.Replace(".", "__")))
                fNode.Add(New XAttribute("OWNER", sOwner))
                erNode.Add(fNode)
            Next
        End If

        source.Add(erNode)
        Dim config As New XElement("CONFIG")
        ' The RestApi text is parsed back into an element so it nests under CONFIG as XML rather
        ' than as escaped text.
        config.Add(XElement.Parse(SerializeToString(cfg.RESTConfig)))
        source.Add(config)
        Return source
    End Function

    Private Function SerializeToString(ByVal newValue As RESTConfiguration) As String
        ' Headers and Parameters start as Nothing and are set only when non-empty, so empty lists
        ' produce no element in the output.
        Dim rea As New RestApi With {
            .Name = newValue.Title,
            .Url = newValue.Url,
            .Accept = newValue.AcceptedReturnFormat,
            .AttachErrorResponse = newValue.ThrowErrorOnException,
            .ContentType = newValue.ContentType,
            .Content = newValue.Content,
            .Description = newValue.Description,
            .Method = newValue.Method,
            .Headers = Nothing,
            .Parameters = Nothing
        }

        If newValue.Headers?.Any Then
            rea.Headers = newValue.Headers.Select(Function(h As ServiceParameter) GetParamValue(h)).ToList
        End If

        If newValue.Parameters?.Any Then
            rea.Parameters = newValue.Parameters.Select(Function(p As ServiceParameter) GetParamValue(p)).ToList
        End If

        ' An empty namespace set keeps XmlSerializer from adding the default xsi and xsd
        ' declarations to the root element.
        Dim emptyNs As New Xml.Serialization.XmlSerializerNamespaces(New Xml.XmlQualifiedName() {Xml.XmlQualifiedName.Empty})
        Dim ser As New Xml.Serialization.XmlSerializer(GetType(RestApi))
        ' Leaving out the XML declaration gives a bare element for XElement.Parse in
        ' ExportFileConfig.
        Dim sett As New Xml.XmlWriterSettings() With {.Indent = True, .OmitXmlDeclaration = True}
        Using stringWriter As New IO.StringWriter()
            Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(stringWriter, sett)
                ser.Serialize(writer, rea, emptyNs)
                Return stringWriter.ToString()
            End Using
        End Using
    End Function

    Private Function GetParamValue(ByVal newParam As ServiceParameter) As RestApi.ParamInfo
        ' A value starting with "%" is stored as Context, every other value as Value.
        If newParam.ParameterValue.StartsWith("%") Then
            Return New RestApi.ParamInfo() With {.Context = newParam.ParameterValue, .Key = newParam.ParameterName, .TestValue = newParam.TestValue}
        Else
            Return New RestApi.ParamInfo() With {.Value = newParam.ParameterValue, .Key = newParam.ParameterName, .TestValue = newParam.TestValue}
        End If
    End Function

    Public Overrides Function GetExternalDependency(ByVal dsConfig As DataSourceConfig) As String
        Dim osConfig As RESTServiceConfig = CType(dsConfig, RESTServiceConfig)
        ' Endpoint is the value DeserializeConfig read from the Url element.
        Return osConfig.RESTConfig.Endpoint
    End Function

    Public Overrides Function RunDataSource(ByVal dsConfig As DataSourceConfig, ByVal formValues As IFormsDataObject, ByVal loadedTexts As System.Collections.Generic.Dictionary(Of String, String), ByVal overridenFiles As System.Collections.Generic.Dictionary(Of String, String)) As System.Data.DataSet
        Dim config As RESTServiceConfig = CType(dsConfig, RESTServiceConfig)

        ' Values are resolved in place on the parameter objects the config holds, because the
        ' service below is built from config.RESTConfig and reads them from there.
        If config.RESTConfig.Parameters?.Any Then
            For Each sp As ServiceParameter In config.RESTConfig.Parameters
                sp.ParameterValue = DSTools.GetParamValue(sp.ParameterValue, formValues, loadedTexts)
            Next
        End If

        Dim ret As ServiceReturn = New DrataVia.Library.Services.RESTServices(config.RESTConfig).ExecuteService(False)
        ' A failed status yields Nothing, while a successful empty or blank body yields a DataSet
        ' with no tables.
        If ret.IsSuccessStatusCode Then
            Return ConvertToDataset(ret.ReturnContent, config.Identifier)
        Else
            Return Nothing
        End If
    End Function

    Private Function ConvertToDataset(ByVal execReturn As String, ByVal identifier As String) As System.Data.DataSet
        Dim returnSet As New DataSet()
        If Not String.IsNullOrWhiteSpace(execReturn) Then
            ' JObject.Parse needs an object at the root, so a top-level array is wrapped: "[1,2]"
            ' becomes {"items":[1,2]}, which later yields one table named identifier|items holding
            ' rows 1 and 2.
            If execReturn.StartsWith("[") Then
                execReturn = String.Format("{{""items"":{0}}}", execReturn)
            End If

            Dim mainObj As JObject = JObject.Parse(execReturn)
            CreateDataTables(returnSet, identifier, mainObj)
            LoadDataTables(returnSet, mainObj)
        End If

        Return returnSet
    End Function

    ''' <summary>
    ''' Builds one table named by identifier from the scalar properties, with nested objects
    ''' flattened into dotted columns, plus a separate table named identifier|property for each
    ''' array. ds is ByRef because it may be replaced by a new DataSet below, and recursive calls
    ''' pass the same reference along.
    ''' </summary>
    Private Sub CreateDataTables(ByRef ds As System.Data.DataSet, ByVal identifier As String, ByVal baseObj As JObject)
        Try
            Dim mainTable As New System.Data.DataTable(identifier)
            For Each jvTag As JProperty In baseObj.Properties()
                If TypeOf jvTag.Value Is JValue Then
                    ' A JSON null gives no type to infer, so the column falls back to String.
                    If CType(jvTag.Value, JValue).Value Is Nothing Then
                        mainTable.Columns.Add(jvTag.Name, GetType(String))
                    Else
                        ' The column takes the CLR type of the parsed value, for example Int64 for
                        ' 5 and String for "x".
                        mainTable.Columns.Add(jvTag.Name, CType(jvTag.Value, JValue).Value.GetType)
                    End If
                ElseIf TypeOf jvTag.Value Is JObject Then
                    AppendColumnsToTable(ds, mainTable, jvTag.Name, CType(jvTag.Value, JObject))
                ElseIf TypeOf jvTag.Value Is JArray Then
                    ' Only the first object element sets the child table's columns; properties
                    ' that appear only in later elements get no column.
                    Dim jo As JObject = CType(jvTag.Value.Children(Of JObject)(), IEnumerable(Of JObject)).FirstOrDefault()
                    If jo IsNot Nothing Then
                        CreateDataTables(ds, $"{identifier}|{jvTag.Name}", jo)
                    Else
                        Dim multDtable As New System.Data.DataTable($"{identifier}|{jvTag.Name}")
                        Dim retValue As JToken = jvTag.Value.ToArray().Where(Function(a) CType(a, JValue).Value IsNot Nothing).Select(Function(a) a).FirstOrDefault()
                        If retValue IsNot Nothing Then
                            multDtable.Columns.Add(jvTag.Name, CType(retValue, JValue).Value.GetType)
                        Else
                            multDtable.Columns.Add(jvTag.Name, GetType(String))
                        End If
                        DSTools.AppendTable(ds, multDtable)
                    End If
                End If
            Next

            ' A root holding only arrays leaves the main table without columns, so it is not added
            ' and the array tables stand alone, as in the wrapped "items" case.
            If mainTable.Columns.Count = 0 Then
                Exit Sub
            End If

            ' Tables already in ds come from arrays handled above, so the main table is put at
            ' index 0 by moving everything into a fresh DataSet after it.
            If ds.Tables.Count > 0 Then
                'Se já tem tabelas, faz o append de uma tabela aqui, coloca na frente e dai pega as já existentes e joga pra baixo
                Dim newDs As New DataSet
                DSTools.AppendTable(newDs, mainTable)

                ' The loop relies on DSTools.AppendTable taking each table out of ds, since a
                ' DataTable can belong to only one DataSet; otherwise Tables(0) would never
                ' change.
                While ds.Tables.Count > 0
                    DSTools.AppendTable(newDs, ds.Tables(0))
                End While

                ds = newDs
            Else
                DSTools.AppendTable(ds, mainTable)
            End If

        Catch ex As Exception
            ' The error is logged and swallowed, so the caller keeps whatever tables were added
            ' before the failure.
            Events.Raise(EventTypes.Errors, "RESTServices.CreateTable", $"CREATING TABLE [{identifier}] {vbCrLf}- ERROR:{ex}", CType(111000, EventCodes), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the columns of a nested object to the parent table with the dotted path as prefix, so
    ''' {"customer":{"name":"A"}} gives the column "customer.name". Arrays inside get their own
    ''' tables named from that dotted path, such as "customer|phones".
    ''' </summary>
    Private Sub AppendColumnsToTable(ByRef ds As System.Data.DataSet, ByRef dt As System.Data.DataTable, ByVal identifier As String, ByVal baseObj As JObject)
        For Each jvTag As JProperty In baseObj.Properties()
            If TypeOf jvTag.Value Is JValue Then
                If CType(jvTag.Value, JValue).Value Is Nothing Then
                    dt.Columns.Add($"{identifier}.{jvTag.Name}", GetType(String))
                Else
                    dt.Columns.Add($"{identifier}.{jvTag.Name}", CType(jvTag.Value, JValue).Value.GetType)
                End If
            ElseIf TypeOf jvTag.Value Is JObject Then
                ' Deeper objects extend the prefix, giving names such as "customer.address.city".
                AppendColumnsToTable(ds, dt, $"{identifier}.{jvTag.Name}", CType(jvTag.Value, JObject))
            ElseIf TypeOf jvTag.Value Is JArray Then
                Dim jo As JObject = CType(jvTag.Value.Children(Of JObject)(), IEnumerable(Of JObject)).FirstOrDefault()
                If jo IsNot Nothing Then
                    CreateDataTables(ds, $"{identifier}|{jvTag.Name}", jo)
                Else
                    ' The column type comes from the first non-null element, and falls back to
                    ' String when every element is null or the array is empty.
                    Dim jv As JToken = jvTag.Value.ToArray().Where(Function(a) CType(a, JValue).Value IsNot Nothing).FirstOrDefault()

                    Dim multDtable As New System.Data.DataTable($"{identifier}|{jvTag.Name}")
                    multDtable.Columns.Add(jvTag.Name, If(jv IsNot Nothing, CType(jv, JValue).Value.GetType, GetType(String)))
                    DSTools.AppendTable(ds, multDtable)
                End If
            End If
        Next
    End Sub

    Private Sub LoadDataTables(ByRef ds As System.Data.DataSet, ByVal baseObj As JObject)
        ' Every table is filled from the same root object; enumerating ds.Tables stays valid
        ' because only rows are added here.
        For Each dtable As DataTable In ds.Tables
            AppendRowsToDataTable(dtable, baseObj)
        Next
    End Sub

    ''' <summary>
    ''' Chooses one of three fill rules by table shape; errors are logged per table, so one failing
    ''' table does not stop LoadDataTables from filling the others.
    ''' </summary>
    Private Sub AppendRowsToDataTable(ByVal dt As System.Data.DataTable, ByVal baseObj As JObject)
        Try
            ' A one-column table uses its column name as a path from the root object. An array
            ' gives one row per element and a scalar gives one row. A one-column table whose "|"
            ' path holds an array of objects goes to the "|" branch, so each element is read.
            If dt.Columns.Count = 1 AndAlso Not (dt.TableName.Contains("|") AndAlso If(baseObj.SelectToken(dt.TableName.Substring(dt.TableName.IndexOf("|") + 1))?.Children(Of JObject)().Any(), False)) Then
                ' The column name doubles as a SelectToken path, so "items" selects the root's
                ' items array.
                Dim columnsPath As String = dt.Columns(0).ColumnName

                Dim column As JToken = baseObj.SelectToken(columnsPath)
                If column IsNot Nothing Then
                    If TypeOf column Is JArray Then
                        Dim colvalues As JToken() = column.ToArray()

                        For Each colvalue As JToken In colvalues
                            Dim newRow As System.Data.DataRow = dt.NewRow
                            ' Each element is cast to JValue, so an element that is itself an
                            ' array or object throws here and ends this table's fill through the
                            ' outer catch.
                            newRow(columnsPath) = CType(colvalue, JValue).Value
                            dt.Rows.Add(newRow)
                        Next
                    ElseIf TypeOf column Is JValue Then
                        Dim newRow As System.Data.DataRow = dt.NewRow
                        newRow(columnsPath) = CType(column, JValue).Value
                        dt.Rows.Add(newRow)
                    End If
                End If
            ElseIf dt.TableName.Contains("|") AndAlso baseObj.SelectToken(dt.TableName.Substring(dt.TableName.IndexOf("|") + 1)) IsNot Nothing Then
                Dim colvalues As JToken() = baseObj.SelectToken(dt.TableName.Substring(dt.TableName.IndexOf("|") + 1)).ToArray()
                For Each colvalue As JToken In colvalues
                    ' Elements that are not objects are skipped.
                    If TypeOf colvalue Is JObject Then
                        AppendRowsToDataTable(dt, CType(colvalue, JObject))
                    End If
                Next
            Else
                ' The fallback builds a single row, taking each column's value by path; a "|" in a
                ' column name is read as a "." step.
                Dim newRow As System.Data.DataRow = dt.NewRow
                For Each dColumn As System.Data.DataColumn In dt.Columns
                    Try
                        Dim curValue As JToken = baseObj.SelectToken(dColumn.ColumnName.Replace("|", "."))
                        ' Missing tokens, JSON nulls and non-scalar tokens are left unset, so
                        ' those cells stay DBNull.
                        If curValue IsNot Nothing AndAlso TypeOf curValue Is JValue AndAlso CType(curValue, JValue).Value IsNot Nothing Then
                            newRow(dColumn.ColumnName) = CType(curValue, JValue).Value
                        End If
                    Catch ex As Exception
                        ' A failing column is logged and skipped, and the row is still added with
                        ' the other values.
                        Events.Raise(EventTypes.Errors, "RESTServices.AppendRowsToDataTable", $"COLUMN VALUE [{dt.TableName}/{dColumn.ColumnName}] {vbCrLf}- ERROR:{ex}", CType(111000, EventCodes), Nothing)
                    End Try
                Next

                dt.Rows.Add(newRow)
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.Errors, "RESTServices.AppendRowsToDataTable", $"ADDING DATA TABLE [{dt.TableName}] {vbCrLf}- ERROR:{ex}", CType(111000, EventCodes), Nothing)
        End Try
    End Sub
End Class
End Namespace
