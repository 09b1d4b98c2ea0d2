Namespace DataSources
    ''' <summary>
    ''' Fuente de datos tipo STORED PROCEDURE
    ''' </summary>
    Public Class Procedures
        Inherits Providers.DataSourceProvider

        ''' <summary>
        ''' Identificador único del Data source provider
        ''' </summary>
        ''' <value>PROCEDURE</value>
        ''' <returns>PROCEDURE</returns>
        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "PROCEDURE"
            End Get
        End Property

        ''' <summary>
        ''' Título legible de la fuente de datos
        ''' </summary>
        ''' <value>Stored Procedure</value>
        ''' <returns>Stored Procedure</returns>
        Public Overrides ReadOnly Property Title As String
            Get
                Return "Stored Procedure"
            End Get
        End Property

        ''' <summary>
        ''' Indica si es una fuente de datos que se usa para fórmulas de un campo
        ''' </summary>
        ''' <value>False</value>
        ''' <returns>False</returns>
        Public Overrides ReadOnly Property IsFormsFormulaProvider As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property ConfigControlName As String
            Get
                Return "Procedures.ascx"
            End Get
        End Property

        Public Overrides ReadOnly Property Icon As String
            Get
                Return "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAD0AAAA9CAYAAAAeYmHpAAAACXBIWXMAAAsTAAALEwEAmpwYAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAiaSURBVHgB7VrNcttGEu4eUqm9LX3cy5pOUns1vCffTK+oquwpyhMEzAtYegJRT2D6BUzqCUzfUiU5Jp9A1D3lULfcwtxUJWI6Xw8GDAgRIChKlBLrq1IBIoCZ+Xp6evpniB7wgAf8ncB0G2iEdapQQIZqRqhOQjX8+k9hd63lfDVhoQmuv1umMb4ZY3QTmtKIBr0J3SDWJ90Ia7RFu8ZSAFIv0GSd84ldC0IqDBmh3aElGqwriOuR1pms0vf4uMHEjQVvnGOkEzwfCcuYdBZ11qy/LoCoNkAzxGkG1/BeHT/XQPgpLRCikAzE0hHa7K8qgNVIN0OQpIMMUSV3hkH0DUhOb0Edt3bCwFqqC/qFMAII4kXyTNyykL6N6BD9jsu0V440Zpar1E2RnaC3I8PSvw2SS/FNWK9E1IBGhGkBWJI2nfQOl32+nLQSrvBHr24gx2/s1HY2TjQPEICJuI1J+F7/hTb0ZWpbReMrJp0irEYkqkpIP5ZToY0DS88wd0ltAknHnvT2814tJv2/MDQGDWELscfdJ3TfobM+5VPc1exUHuXNtilqw1SwbgCOZOk6uReAForIUG8rhnbzXjNUAmLcev6LgJ8ue6MUaTR0gDWzR/cdO2HXG9xCVKkkDPFr2g6frrIfbgzOf+DXcGODMq+XnGnsxQrm0FT5F7MddiHVUh3cKpRsM/yICfkIixyowYUrPFj2WamZZitvoi9oMNsPlbxQKNutMZO8R4DQp004Ker+blEDfv4LYd5N+fix/3BpO2aLOss2pdLqrZYRzn6IbaHtyMMTQtN1dPAK6vJKW5JmqBoxVrfUCoRw3SgpJqeEAh/IPEZbAQtrxOY4cXwZwhkZxM5SN+5jJ1zafHnSCRLy+jHUywok7v1hrCtVef3bNZzqodmKIyUWdV91cGkh1Ij9jGmgkcye+KeeoP9/EhOVwRdT6l9c07asTjqF6UlvQPTnGnJCUNKYEbWiLmLSWQIRRwakFjYkV36Zi9LQ1njrkgZpkhd0faxFOousEOaAuPsfIB5tufBxRl5DzcplPPMXqgE5SyGim8ONki4EyFzQ4lj6kjaLslvW3woPpD8XPJD+XPBA+nPBX4u0+uRaXFgTpUhbw69uorNrQ0PI7dYvLqyt8m9GQ9u88YgLg881KsxrrjAGMzthD/5ynFpFbUkiebnxBILLufOpD0TUo/NkizOeRSit3hpAzBIIqmYbgqlS6Agz9+xJ95Gtis/K8t7cbOt9SW0s6XvzIcLC+iyBgIEgdu5j9o8QCQxuJHmAHBxC0wN29SsZIfDaJw1g4kgNE2vP3Huad2+2znH3GDG3rvFJuvqiiY1lGllKvZE5aUU/9XrZakICjW+RnzpzFUWDEutxb0SrET5Ayqed/VlcpdLF6ORm2BcazHbYgfBfiQ9gUqqvqPml+CxvMlaLslLZk3QtyUmZkcbRDIpoBqWlpdUxxTXnM82gWJdEiCuXlFQupxAQZgQZkTAWP+/bk7cd0/yhje8PPOGJ07Qfu+NkGEhOtpEWqrEXfrr6ws2WVmQaBnlvhKO99UmnyPsGe7qOqlUKrC/bamk1lnw8QyoMvTjj4VM9CaRK7/GTZl7cWkTap+euJ2/bEGyvOqV6XCDszs8YZtAJvxHuaYw+l0ER+V0NUBHWj6cxgGmcOBjMfvOC0GSB+DrzLBU0dxqBByoH/GnBvWEq5jXItNwjCBbtjpf1PRejowzFzN/qbdGWdTtJhD8FUQpSlRZrDYqhojvhm5VtggerPxHfzS2HLDaXOSmC1qCQSdXlUYFmREmePYHOoNGTD2755BbhoS2P9GrJDoq6u1vSWl6FMRJN73qjFZkM4Yxl93t2yCguSiPMbE3SI7ft8Tt8BwNJo0XCuTvfezvc1cqEI+AJs+X9ufq3CmVGGJYd5VfdurTw7mrmVZSRU7BTJPqZjthlX9GmEw76yDgtd0Zaa0/uRuiNIXkJQk+in9720u9oFSW+4Y5uZW7f1aWgJw3iHHhjzjtUq37cDVU4FZZnzkA6T9K343Fn6p1UF+2H7p7NeUcrG3Elww7nHoBcYgOwS9SvWHk8R4Z1ZJrhe7d1ynwl8y5Dy3irwZrNKwY6x4bUA81UIzUI8X7AtLpgW9P2sHzEB0ucsRN3aMj0dAO/dmtWqO18ZqI2fegeJW9oYdB5eXF9HEuZ3uvpQ780dN8fztkArF344e/g4TVSTtAoOoYLncKdzTTCwg4z9mcdOOJft/Y49vBmL7mKCR/GA+W2ET5Nl2Wd65lGdXbGTde7qvYh1vfLbN/FMx37ybd2/MLPgP4RfOY+uvq2kvGZ1SWtbKMays7P92qOMBNlWTgxc+4p++cwjN/5EtNCFJLOqNcEku/QbUAtsNBTp5LVq6Wf6EOvj0t/WTPQFi38kRWja3mQ916lsJVPozF/+V8digYT3/CToC6PgzMaj260+G6+CqDqTi1H9vh62RCF/CcYYa/XiO25fBkMdfyL3qssbejT6SAhDlEG8G/3HPmvg3M0+ivdAPirZ6pBNcvy/1mbura/Dp7Tv6GxeUKG80JPgoAeB7/inQv6eTTB2P6FcT7HgM/l02iwsD8qiwUJBBfkCw3XPX7hYmDQnJ3tTGVR9PmVM59x3uxdsoZd0oBkX7M48MBOnbcGI5m12quTTpCQ14OomU1fhYCLbj3DVQ6pV3bCEHtq98qDOAHhzoWB+EvyxslsI6PD2IPjw/DadpBhNbaX+ZmT1UmnkD1+UfTuouMXotuKN46OuBrMWJDQIDlUA2Z8akj3dWxzbTfoZkuzowGWwzMNQ12mRWSXYg/ubNkZ1rVIZ5E5fuGSCMnxi5zOh9FJt1HUZqIF6kfLVL7T3zQrq9ei859FuFHShVhw/KLUWXF8Z7aQYMgsJZcSPn7bomtgc6TXgR5qn3LPLyF3wN5GMG735cz5Ax5wf/AH9OIS1sqiOV4AAAAASUVORK5CYII="
            End Get
        End Property

        ''' <summary>
        ''' Obtiene el tipo de objeto que contiene la configuración de esta fuente de datos
        ''' </summary>
        ''' <returns>Tipo de datos de la configuración de fuente de datos</returns>
        Public Overrides Function GetConfigObjectType() As Type
            Return GetType(ProcedureConfig)
        End Function

        ''' <summary>
        ''' Carga en memoria los datos de configuración para la fuente de datos pasado como parámetro
        ''' </summary>
        ''' <param name="configNode">Nodo xml dentro de Dessign que contiene la definición de la fuente de datos</param>
        ''' <returns>Estructura FormDataSource con la configuración para el formulario</returns>
        Public Overrides Function LoadConfigFromFile(configNode As Xml.XmlNode) As Structs.DataSourceConfig

            Dim result As New ProcedureConfig
            ' The Identifier is derived from NAME with "(" turned into "_" and uppercased. Title
            ' keeps the raw NAME.
            result.Identifier = DrataVia.Library.Text.ClearString(configNode.Attributes("NAME").Value.Replace("(", "_")).ToUpper
            result.Provider = configNode.Attributes("TYPE").Value
            result.Title = configNode.Attributes("NAME").Value
            'Solo debe quedar el nombre después de quitar el provider
            result.ProcedureName = result.Title.Substring(0, result.Title.LastIndexOf("(") - 1).Trim
            With result
                If configNode.Attributes("CONNECTION") IsNot Nothing Then .ConnectionAlias = configNode.Attributes("CONNECTION").Value

                If configNode.Attributes("PARAMETERS") IsNot Nothing AndAlso
                    Not String.IsNullOrWhiteSpace(configNode.Attributes("PARAMETERS").Value) Then
                    Dim tmpParams As New List(Of Structs.DataSourceParameter)
                    Dim strParams = configNode.Attributes("PARAMETERS").Value.Split(";"c)
                    For Each param As String In strParams
                        ' Each entry must have at least five "þ" fields (name, type, ignored,
                        ' value, test value), or the indexing throws IndexOutOfRangeException. The
                        ' third field is skipped here, and ExportFileConfig writes 9999 in that
                        ' slot. Names and values cannot contain ";" or "þ", since those are the
                        ' separators.
                        Dim tmp = param.Split("þ"c)
                        Dim tmpProp As New Structs.DataSourceParameter With {
                        .ParameterName = tmp(0),
                        .ParameterType = tmp(1),
                        .ParameterValue = tmp(3),
                        .TestValue = tmp(4)
                        }

                        tmpParams.Add(tmpProp)
                    Next
                    If tmpParams.Any Then
                        .Parameters = tmpParams
                    End If
                End If

                ' The null-conditional yields Nothing when RETURNVALUES is missing, and If treats
                ' that as False. Each child must carry a NAME attribute, which fills both
                ' AccessPath and Name.
                If configNode("RETURNVALUES")?.HasChildNodes Then
                    Dim tmpReturns As New List(Of Structs.DataSourceReturn)
                    For Each item As Xml.XmlNode In configNode("RETURNVALUES").ChildNodes
                        Dim tmpReturn As New Structs.DataSourceReturn With {
                            .AccessPath = item.Attributes("NAME").Value,
                            .Name = item.Attributes("NAME").Value
                        }
                        tmpReturns.Add(tmpReturn)
                    Next
                    If tmpReturns.Any Then
                        .ReturnValues = tmpReturns
                    End If

                End If
            End With

            Return result

        End Function

        Public Overrides Function UpdateConfigParams(baseconfig As Structs.DataSourceConfig, controlConfigs As IEnumerable(Of Structs.ControlConfig), controlMappings As Dictionary(Of String, String)) As Structs.DataSourceConfig

            ' Throws InvalidCastException for any config that is not a ProcedureConfig. The same
            ' instance that was passed in is returned.
            Dim tmpConfig As ProcedureConfig = DirectCast(baseconfig, ProcedureConfig)

            If tmpConfig.Parameters?.Any Then
                For Each param As Structs.DataSourceParameter In tmpConfig.Parameters
                    param.ParameterValue = DSTools.UpdateParamDefinition(param.ParameterValue, controlConfigs, controlMappings)
                Next
            End If

            Return baseconfig

        End Function


        ''' <summary>
        ''' Crea el XElement para exportar la configuración al XML
        ''' </summary>
        ''' <returns>XElement con el contenido de la configuración</returns>
        Public Overrides Function ExportFileConfig(dsConfig As Structs.DataSourceConfig, formConfig As Objects.FormularioConfig) As XElement
            ' Throws InvalidCastException unless the config was built as a ProcedureConfig.
            Dim tmpConfig As ProcedureConfig = DirectCast(dsConfig, ProcedureConfig)
            Dim tmpDataSource As New XElement("DATASOURCE")

            tmpDataSource.Add(New XAttribute("TYPE", "PROCEDURE"))
            tmpDataSource.Add(New XAttribute("NAME", tmpConfig.Title))
            ' Title must be set, because an XAttribute built with a Nothing
            ' value throws ArgumentNullException. CONNECTION is optional on load, so it is
            ' written only when ConnectionAlias is set.
            If tmpConfig.ConnectionAlias IsNot Nothing Then tmpDataSource.Add(New XAttribute("CONNECTION", tmpConfig.ConnectionAlias))

            Dim tmpParams As New System.Text.StringBuilder
            If tmpConfig.Parameters?.Any Then
                Dim sep As String = String.Empty
                For Each item As Structs.DataSourceParameter In tmpConfig.Parameters
                    tmpParams.Append(sep)
                    sep = ";"
                    ' The first entry gets no leading ";" because sep is empty until after the
                    ' first append. For example, two parameters give
                    ' "IDþintþ9999þ$$Clientþ5;NAMEþvarcharþ9999þþ".
                    tmpParams.Append($"{item.ParameterName}þ{item.ParameterType}þ9999þ{item.ParameterValue}þ{item.TestValue}")
                Next
            End If

            ' Always written, even when empty. On load, an empty or whitespace value leaves
            ' Parameters as Nothing.
            tmpDataSource.Add(New XAttribute("PARAMETERS", tmpParams.ToString))

            Dim tmpReturns As New XElement("RETURNVALUES")

            If tmpConfig.ReturnValues?.Any Then
                For Each item As Structs.DataSourceReturn In tmpConfig.ReturnValues
                    Dim tmpReturn As New XElement("RETURNVALUE")
                    tmpReturn.Add(New XAttribute("NAME", item.AccessPath))
                    ' OWNER is written for the XML file only. LoadConfigFromFile never reads it
                    ' back.
                    tmpReturn.Add(New XAttribute("OWNER", tmpConfig.ProcedureName))
                    tmpReturns.Add(tmpReturn)
                Next
            End If
            ' Always added, even with no children. On load, HasChildNodes is then false and
            ' ReturnValues stays unset.
            tmpDataSource.Add(tmpReturns)

            Return tmpDataSource
        End Function

        ''' <summary>
        ''' Obtiene la llave de la dependencia externa para simplificar y mantener en caché en Forms
        ''' </summary>
        ''' <returns>llave con la que puede validarse si tiene que cargarse nuevamente el simple en Forms</returns>
        Public Overrides Function GetExternalDependency(dsConfig As Structs.DataSourceConfig) As String
            Dim tmpConfig As ProcedureConfig = DirectCast(dsConfig, ProcedureConfig)

            ' Only the procedure name forms the key, so configs that call the same procedure share
            ' one cache dependency.
            Return tmpConfig.ProcedureName
        End Function

        ''' <summary>
        ''' Obtiene la información con la consulta a la fuente de datos y la explosión de las tablas en formato DataSet
        ''' </summary>
        ''' <returns>DataSet con el resultado de las respuestas de la petición</returns>
        Public Overrides Function RunDataSource(dsConfig As Structs.DataSourceConfig, formValues As Interfaces.IFormsDataObject, loadedTexts As Dictionary(Of String, String), overridenFiles As Dictionary(Of String, String)) As System.Data.DataSet

            Dim tmpConfig As ProcedureConfig = DirectCast(dsConfig, ProcedureConfig)

            If tmpConfig.Parameters?.Any Then
                For Each param As Structs.DataSourceParameter In tmpConfig.Parameters
                    ' Replaces each parameter's definition with its resolved value before the
                    ' call. ParameterValue must not be Nothing here, because ToString is called on
                    ' it.
                    param.ParameterValue = DSTools.GetParamValue(param.ParameterValue.ToString, formValues, loadedTexts)
                Next
            End If

            Dim myTable As DataTable = Management.DataTools.ExecuteProcedure(tmpConfig.ConnectionAlias, tmpConfig.ProcedureName, tmpConfig.Parameters, False)

            'Formularios sí puede utilizar DataSets
            If myTable Is Nothing OrElse myTable.Rows.Count = 0 Then Return Nothing

            Dim result As New DataSet
            DSTools.AppendTable(result, myTable)

            Return result
        End Function

        ''' <summary>
        ''' Elementos específicos para la configuración de un data source de formularios
        ''' </summary>
        <Serializable()>
        Public Class ProcedureConfig
            Inherits Structs.DataSourceConfig

            ''' <summary>
            ''' Nombre del objeto que ejecuta el query de SQL
            ''' </summary>
            Public Property ProcedureName As String

            Public ConnectionAlias As String

            Public Property Parameters As IEnumerable(Of Structs.DataSourceParameter)


            ''' <summary>
            ''' Not serialized because it is computed from Parameters every time it is read.
            ''' </summary>
            <Newtonsoft.Json.JsonIgnore>
            Public Overrides ReadOnly Property FieldDependencies As Dictionary(Of String, Boolean)
                Get
                    ' Returns Nothing rather than an empty dictionary when there are no
                    ' parameters.
                    If Parameters?.Any Then
                        Dim result As New Dictionary(Of String, Boolean)
                        For Each param As Structs.DataSourceParameter In Parameters
                            ' A value counts as a field reference only when it starts with "$$".
                            ' Replace removes every "$$", so "$$Client" gives "Client". When two
                            ' parameters use the same field, the first one's IsRequired is kept.
                            If DSTools.GetString(param.ParameterValue).StartsWith("$$") Then
                                Dim fieldName As String = param.ParameterValue.ToString.Replace("$$", String.Empty)
                                If Not result.ContainsKey(fieldName) Then
                                    result.Add(fieldName, param.IsRequired)
                                End If
                            End If
                        Next
                        Return result
                    End If
                    Return Nothing
                End Get
            End Property

        End Class

    End Class

End Namespace
