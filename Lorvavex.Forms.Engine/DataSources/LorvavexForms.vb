' Exposes the stored submissions of a published form as a data source, and reads and writes its
' settings as a DATASOURCE XML element. LoadConfigFromFile turns that element into a
' LorvavexFormsConfig, whose FormAlias names the source form. ExportFileConfig writes the same
' shape back, adding the exported form's field aliases and a fixed sort. RunDataSource resolves
' the alias to its last published form, lists that form's records through its DataManager, and
' returns them as a one-table DataSet with the mapped key columns renamed.
Imports System.Xml.Linq
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Objects

Namespace DataSources
    Public Class LorvavexForms
        Inherits Providers.DataSourceProvider

        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "FORMULARIO"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                Return "Formulário"
            End Get
        End Property

        Public Overrides ReadOnly Property IsFormsFormulaProvider As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property ConfigControlName As String
            Get
                Return "LorvavexForms.ascx"
            End Get
        End Property

        Public Overrides ReadOnly Property Icon As String
            Get
                Return "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAD0AAAA9CAYAAAAeYmHpAAAACXBIWXMAAAsTAAALEwEAmpwYAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAKDSURBVHgB7ZtBbtNAFIb/N/EBfAJkYMMyS3YEKZG65AZMdux6BMoNygliTlDYVUolfIPCDdwbhF0Wlh9vHEdIJWrG8Yxj1/OpUuvGk+SbsZP/xS9AIBB4ThBOYa5nivGRCQkcw0CGu/QLPNJMeqYTirAi0AweKcFXPsXtpWc6pgnd0251NzL0q0KZwRHMiJnoZr/tUzxqsOelzFAi05SXE36P21VewiEXOlHFv00FuirnGj7Ele2OxKSrAcxL3KY5fMEyqSSPgZ24vH58hmPspGUV9od1cZdm8M06TX2KW690BZtzuSM8ijeT7hpP4v2WNngQ77+0wbH4MKQNDsWHI21wJD4saYMD8eFJG1qKD1Pa0ELcPnt3BSGmuf5ptS9XPxupCeI6q/+RrH59bFh/pLeS9nbPJj61dFVMl1IEnUF6oacy/fF//y+QI3uiUMnSTXmhX0ZF8w8mHpelx3ArLTW3zPb9oZs4wg85FD88OV6qN6kuczTlUVl6DLfSslpYLL8RH1otyhj9wPnhXa5XGj1nuG9ZLQjSYyFIj4VRSneXyNpwLM01pLNE1garNNeADhNZG9ymuZDIxkKQHgtBeiyEROaEkMjcEBKZA0IiGwtBeiwE6bHwPKS3dRhSdn1udtLb+s5M16AEEPQNhan5JVcvH+x2t0FCR9WHbQZEcN6r2QrTnUxUPSdF/N1myAS2vJ7+lovln2S53/IrmdgX0wfkv7prmzyE5HxSdEOEN1V38jpd2gxr1uS+0Fqy9Wq/yeAM50JONWJK6r/rdmy7oqT51xnkAvikoFQO93c4P1WzfVmU11Xut+S073AY5FyKot0LyDmIpNzcZh77zgOBwGD4C5anChBHKPKWAAAAAElFTkSuQmCC"
            End Get
        End Property

        Public Overrides Function GetConfigObjectType() As Type
            Return GetType(LorvavexFormsConfig)
        End Function

        Public Overrides Function LoadConfigFromFile(configNode As Xml.XmlNode) As DataSourceConfig
            ' Identifier is NAME with "(" replaced by "_", passed through ClearString and
            ' upper-cased, while Title keeps NAME as written; a missing NAME or TYPE attribute
            ' makes the indexer return Nothing and .Value throws.
            Dim dsInfo As New LorvavexFormsConfig() With {.Identifier = DrataVia.Library.Text.ClearString(configNode.Attributes("NAME").Value.Replace("(", "_")).ToUpper(), .Provider = configNode.Attributes("TYPE").Value, .Title = configNode.Attributes("NAME").Value}

            ' Re-parsing the node as an XElement lets the null-conditional chain give Nothing for
            ' FormAlias when CONFIG or FormAlias is absent, instead of throwing.
            Dim configNodes As XElement = XElement.Parse(configNode.OuterXml)
            dsInfo.FormAlias = configNodes.Element("CONFIG")?.Element("FormAlias")?.Value

            ' When RETURNVALUES is absent the condition is Nothing, which If treats as False, so
            ' ReturnValues is left as it was.
            If configNode("RETURNVALUES")?.HasChildNodes Then
                Dim returList As New List(Of DataSourceReturn)
                For Each returnNode As Xml.XmlNode In configNode("RETURNVALUES").ChildNodes
                    ' AccessPath and Name both take the raw NAME attribute; nothing is cleaned
                    ' here.
                    Dim retourInfo As New DataSourceReturn With {.AccessPath = returnNode.Attributes("NAME").Value, .Name = returnNode.Attributes("NAME").Value}
                    returList.Add(retourInfo)
                Next
                If returList.Any() Then dsInfo.ReturnValues = returList
            End If

            Return dsInfo
        End Function

        ''' <summary>
        ''' Nothing in the config depends on the form's controls, so the config is returned
        ''' unchanged.
        ''' </summary>
        Public Overrides Function UpdateConfigParams(baseconfig As DataSourceConfig, controlConfigs As IEnumerable(Of ControlConfig), controlMappings As Dictionary(Of String, String)) As DataSourceConfig
            Return baseconfig
        End Function

        Public Overrides Function ExportFileConfig(dsConfig As DataSourceConfig, formInfo As FormularioConfig) As XElement
            ' Throws InvalidCastException when given a config of another provider.
            Dim serverConfig As LorvavexFormsConfig = CType(dsConfig, LorvavexFormsConfig)
            Dim dsElement As XElement = New XElement("DATASOURCE")
            dsElement.Add(New XAttribute("TYPE", "FORMULARIO"))
            ' NAME is written from Title, so LoadConfigFromFile derives the same Identifier again
            ' on reload.
            dsElement.Add(New XAttribute("NAME", serverConfig.Title))
            Dim configNode As XElement = New XElement("CONFIG")
            configNode.Add(New XElement("FormAlias", serverConfig.FormAlias))
            Dim fieldsMappings As IEnumerable(Of Structs.ControlConfig) = Configuration.ConfigurationManager.GetFieldsConfiguration(formInfo, True)
            ' Um FormAlias pode ser editado para apontar para um Formulário diferente do original e uqe não possui os campos mapeados
            If fieldsMappings?.Any() Then
                ' Field aliases are joined without spaces, e.g. aliases nome and email give
                ' "nome,email".
                configNode.Add(New XElement("FormFields", String.Join(",", fieldsMappings.Select(Function(f) f.Apelido))))
            End If
            ' Sort column and direction are written as fixed values; LoadConfigFromFile reads back
            ' only FormAlias from CONFIG.
            configNode.Add(New XElement("FormFieldSort", "CodigoAutomatico"))
            configNode.Add(New XElement("SortAscending", "0"))
            dsElement.Add(configNode)

            ' The RETURNVALUES element is always added, empty when there are no return values.
            Dim returnsNode As New XElement("RETURNVALUES")
            If serverConfig.ReturnValues?.Any Then
                Dim dsName As String = serverConfig.Title
                If dsName.Contains("(") Then
                    ' "Pedidos (2)" gives OWNER "Pedidos": the text from the "(" is cut and the
                    ' trailing spaces are trimmed.
                    dsName = dsName.Substring(0, dsName.IndexOf("(")).TrimEnd()
                End If
                For Each returnInfo As DataSourceReturn In serverConfig.ReturnValues
                    Dim returNode As XElement = New XElement("RETURNVALUE")
                    returNode.Add(New XAttribute("NAME", returnInfo.AccessPath))
                    returNode.Add(New XAttribute("OWNER", dsName))
                    returnsNode.Add(returNode)
                Next
            End If
            dsElement.Add(returnsNode)
            Return dsElement
        End Function


        Public Overrides Function RunDataSource(dsConfig As DataSourceConfig, formValues As Lorvavex.Forms.Interfaces.IFormsDataObject, loadedTexts As Dictionary(Of String, String), overridenFiles As Dictionary(Of String, String)) As System.Data.DataSet
            Dim publishedForm As Objects.PublishedForm = Lorvavex.Forms.Management.PublishedForm.GetLastPublished(CType(dsConfig, LorvavexFormsConfig).FormAlias)
            Dim keyFieldsMapping As Dictionary(Of String, String) = Configuration.ConfigurationManager.GetKeyFieldsMapping(publishedForm)
            ' Callers get Nothing, not an empty DataSet, when the alias has no published form.
            If publishedForm Is Nothing Then Return Nothing
            ' The DataManager is built from the id and version of that publication.
            Dim formsDM As New FormControl.DataManager(publishedForm.FormId, publishedForm.Version)
            Dim dsContent As IEnumerable(Of Interfaces.IFormsDataObject) = formsDM.List()
            ' Nothing is also returned when the listing is Nothing or empty.
            If (dsContent?.Any) Then
                Dim dsToReturn As New DataSet
                Dim dtResult As DataTable = DSTools.ToDataTable(dsContent)
                ' Each mapping pair whose key differs from its value renames the column named by
                ' the value to the key, e.g. "Cliente" → "campo_3" renames column campo_3 to
                ' Cliente; pairs with equal key and value need no rename and are skipped.
                For Each DtColumn As KeyValuePair(Of String, String) In keyFieldsMapping.Where(Function(f) f.Key <> f.Value)
                    dtResult.Columns(DtColumn.Value).ColumnName = DtColumn.Key
                Next
                ' The new DataSet holds only this table.
                DSTools.AppendTable(dsToReturn, dtResult)
                Return dsToReturn
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Serializable settings holding the alias of the source form; FieldDependencies returns
        ''' Nothing, so no field dependencies are declared.
        ''' </summary>
        <Serializable>
        Public Class LorvavexFormsConfig
            Inherits DataSourceConfig
            Public Property FormAlias As String
            Public Overrides ReadOnly Property FieldDependencies As Dictionary(Of String, Boolean)
                Get
                    Return Nothing
                End Get
            End Property

        End Class
    End Class
End Namespace
