' Runs a formula looked up by name and returns its result as a one-row table. The config names the
' formula and lists parameters; each parameter value is resolved against context, form fields,
' loaded texts or taken as a literal, and the resolved set is passed to the formula in one call.
' FormulaConfig also reports which form fields its "$$" parameters read, marking each dependency
' with that parameter's IsRequired flag.
Imports DrataVia.Library
Imports DrataVia.Library.ContextManagement
Imports Lorvavex.Forms.Interfaces
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Providers
Imports Lorvavex.Forms.Structs

Namespace DataSources

  Public Class Formulas
    Inherits DataSourceProvider

    Public Overrides ReadOnly Property Identifier As String
      Get
        Return "FORMULAS"
      End Get
    End Property

    Public Overrides ReadOnly Property Title As String
      Get
        Return "Formulas"
      End Get
    End Property

    Public Overrides ReadOnly Property IsFormsFormulaProvider As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property ConfigControlName As String
      Get
        Return "Formulas.ascx"
      End Get
    End Property

    Public Overrides ReadOnly Property Icon As String
      Get
        Return "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAD0AAAA+CAYAAACY9hNHAAAACXBIWXMAAAsTAAALEwEAmpwYAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAXGSURBVHgB7VrdcdtGEN4F6byGqSBMBZErMBUzM3mzXIGgNBCpAtIVSGkghCqI/JYZ0SOpAisViOlAeTZ4611AxC0OB/FIQDRl85uhBBD3993u7R8IsMMOO3xNQNgUhvEgIjgghFc8bZ8n7hHANaX0Fq6Te9gguvDUYLJMcISAA9livct8Peh0YS9l8rBBPK2kh/FpBHgM9ZPfzKeTAWwYT0Yah/FVJl2LeyA4j5Au0hRuN63SGk+j3ixhTZgALyg1R0LUwJdH+5L+JY6jCCdqindm+tcYtggRtAxEHKmbZNsIC9olzVJGhH52jTAzHfMOthCtkmbCB+ruGv5JZrCFaFm98ediYDLnsKVoj/Qg7hWqzcjc0paiPdIcWam7+y/ph5ehPT9N0Fs4QP73b3C/QdzHDl5lQ8xpnzdrButAxukCu0rcI4Jj+DCpPV6tSTpSqm1E0oEQwnIs5BN1IYZ10eUxOCCSRIbXcibHra5pe+pNljQChZ1n7eIYpgsJrIvchiw2u8cbWBvzt0aaU8bCcqOBWUgfjODQ3mDSyMVlNoRUXIB/1Em7RZeFxQRMZra0uZxBFZ+3EciYNNOUQtqdSMcNFq2R5rPUX1yzu5otax91rPpJilmS8q/xXjSMx7IxtQPws6zN69gSy6X95+LWRHjonRvaQK5GPTX5bFkXQnxV3CAl+hka/Jv/jqIufvQSl5ggs/jcBrmtUmOjChK8mXu+udshrX00Bal2Ty9o3ilXTtCuqoddnbEV8420ASxhmlyDUnHRGrdJO6TJSpkX89/S9nqTODFxDZghOrKPYcD5ubXEkrqWqjF44gZCRHSzuOa63MCdvhXS7Bf31IR3y9p3lJSQPJsk0iIoziaTPJVaW2b8qqnrmdudN2pW3FBVI1qXNARImtRCeJO8Pt18mBxztbR4hoQTjrhOQ1JXPh56zO/d56uHoR7DIj66KMEYPk9uG9ewqZCV/9dGb9Slt5iyMZOznZHFPhTd2CcH+HXWjJ/c71aTtFQ3u3jnfkoFwAgrbfD10Z0zay9ovowUVaXJqj+/TJK6bvMlxnQl0o+Vcx9DJiUtfRMem5tpIme21N5EZRe3KlZUb+Rdp9jz4Ed1XT3TBBclFcdw0qxdYrhKmsHn+5TP+35dFzGUbDdqsRLphyLfGMqLGrAGXOWrgVtzOXkZMJQlTaUNA8/YY/drcWMkbizXggocQ1nxJs2tt/bRBP+HdDHqzHFk1vc2EvdEpcDk1nFjI1/g4a7J500ak3Z8dFhK+UK5orpQsQPjkntiS27mNM6CmRy9LFz1ZFKljC+qlq2aS1qHg6FnNXc1NlR0XRxHXWz9Du2wD+4pe0PCbzkX3+eFh1F1SWhDXI8lb0ya1Jn07WptPxV48MIP9DM36iq5p8uE+9GJan1c2jSJ3Kzhu8/bl9FCRKby6BVcEUvv/eKa33W9KT1baExN1CVujBbZVK7uxbzyDtyOCzfgQWPS+kyuUvbl0tCFGmNQSg8lEiM+w5/oZV3URdPJftFGJRx6A+UNKfjX3AC/cSKfYuESzHSy0ng4PLrKCGcgftGXjKEJtPuU9aT0g68U3UzSacmIBUvZdrEqntW0GoJVO7bDcc2tpvbeiLSTIgb5aA23pvVghNaDGDNl8R97rdSIdEiK+ChEEkTF4jqmphoSBh2Q3KZ5BcWLpqTLFZA1YF7AmRQG+fN+/l2DH9xcJ1nEJuOYjvXlPjR7rYM2QQ8q+/rA1nkO1ZLOOpDCQ0i7RpJeFvlsK9YnnUdB9hx9+hZIR1Yls2L9Fr+adbEe6UpVslklY9NYy5BJ2gcq7XOL9duO1UlzcZCZVtO+Z4Rw0vqHrQtIVXJaX5XcVtQnCFKKkQhJfiUA8Mb5naf0POd6WAzPEF7SnP18rCvjPLQ48b1OeS6oknbSRafxzRzp2FeNeE7wSjoa/j5mAzWA/OfK94R0m2VEz8gX77DDDjvssMNXgM9q0SbcMUxzmQAAAABJRU5ErkJggg=="
      End Get
    End Property

    Public Overrides ReadOnly Property Enabled As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides Function GetConfigObjectType() As Type
      Return GetType(FormulaConfig)
    End Function

    Public Overrides Function LoadConfigFromFile(configNode As Xml.XmlNode) As DataSourceConfig
      'Não existe suporte neste provider para exportação via arquivo XML
      Return Nothing
    End Function

    Public Overrides Function UpdateConfigParams(baseconfig As DataSourceConfig, controlConfigs As IEnumerable(Of ControlConfig), controlMappings As Dictionary(Of String, String)) As DataSourceConfig
      Return Nothing
    End Function

    Public Overrides Function ExportFileConfig(dsConfig As DataSourceConfig, formConfig As Objects.FormularioConfig) As Xml.Linq.XElement
      Return Nothing
    End Function

    ''' <summary>
    ''' dsConfig must be a FormulaConfig, and the formula is found through FormsFormulas by its
    ''' FormulaIdentifier.
    ''' </summary>
    Public Overrides Function RunDataSource(dsConfig As DataSourceConfig, formValues As IFormsDataObject, loadedTexts As Dictionary(Of String, String), overridenFiles As Dictionary(Of String, String)) As DataSet

      Dim config As FormulaConfig = dsConfig
      Dim workingFormula As FormulaProvider = FormsFormulas.GetFormula(config.FormulaIdentifier)

      Dim workingParameters As New Dictionary(Of String, Object)
      ' A Nothing parameter list is treated as empty, so the formula then receives an empty
      ' dictionary. Each value goes through GetParamValue: "%%key" reads context, "$$Age$$" reads
      ' form property Age, "$$Intro|TXT$$" reads a loaded text, and any other value is passed as
      ' literal text. Parameter names must be distinct, since Dictionary.Add throws on a repeat.
      For Each workingParam As DataSourceParameter In If(config.Parameters, Enumerable.Empty(Of DataSourceParameter)())
        workingParameters.Add(workingParam.ParameterName, GetParamValue(workingParam.ParameterValue, formValues, loadedTexts))
      Next

      ' The result's runtime type sets the column type. The table is named after the data source's
      ' Identifier and is returned alone in a new DataSet.
      Dim formulaValue As Object = workingFormula.ExecuteFormula(workingParameters)
      Dim newReturnTable As New DataSet
      Dim newDataTable As New DataTable(dsConfig.Identifier)
      newDataTable.Columns.Add("RETURNVALUE", formulaValue.GetType)
      Dim newRow As DataRow = newDataTable.NewRow
      newRow("RETURNVALUE") = formulaValue
      newDataTable.Rows.Add(newRow)
      AppendTable(newReturnTable, newDataTable)

      Return newReturnTable

    End Function

    <Serializable()>
    Public Class FormulaConfig
      Inherits DataSourceConfig

      Public Property FormulaIdentifier As String
      ''' <summary>
      ''' Each ParameterValue holds the reference string that GetParamValue resolves when the data
      ''' source runs.
      ''' </summary>
      Public Property Parameters As IEnumerable(Of DataSourceParameter)

      ''' <summary>
      ''' JsonIgnore keeps this computed property out of Json.NET serialization of the config.
      ''' </summary>
      <Newtonsoft.Json.JsonIgnore()>
      Public Overrides ReadOnly Property FieldDependencies As Dictionary(Of String, Boolean)
        Get
          'retorna as dependências de campos de acordo com as propriedades do objeto
          If Parameters IsNot Nothing AndAlso Parameters.Any Then
            Dim FieldDefinitions As New Dictionary(Of String, Boolean)
            For Each workingParam In Parameters
              ' GetString guards against a Nothing ParameterValue before the prefix test. Only
              ' "$$" references count as field dependencies; "%%" context keys and literals are
              ' skipped.
              If DSTools.GetString(workingParam.ParameterValue).StartsWith("$$") Then
                ' All "$$" are removed, so "$$Age$$" gives the key "Age" and "$$Intro|TXT$$" gives
                ' "Intro|TXT".
                Dim workingField As String = workingParam.ParameterValue.ToString.Replace("$$", String.Empty)
                ' When several parameters read the same field, the first one's IsRequired value is
                ' kept.
                If Not FieldDefinitions.ContainsKey(workingField) Then
                  FieldDefinitions.Add(workingField, workingParam.IsRequired)
                End If
              End If

            Next

            Return FieldDefinitions
          Else
            ' With no parameters the result is Nothing, not an empty dictionary.
            Return Nothing
          End If

        End Get
      End Property
    End Class

  End Class

End Namespace
