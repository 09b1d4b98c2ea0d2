' Turns an XML file kept in the form's directory into a DataSet. LoadConfigFromFile reads the file
' named by the config and keeps its text Base64-encoded in XMLConfig.Content. ExportFileConfig
' writes the DATASOURCE element and, as a side effect, decodes that content back into the file.
' RunDataSource takes an override entry keyed "Identifier|Filename" first, then the stored
' content. It loads the text with DataSet.ReadXml, or with ReadDSFromXML when the
' PreventXXEReferences setting is on, which builds tables from XPath expressions with the XML
' resolver switched off. ResolveContentPath confines every file read and write to the form's base
' directory.
Imports Lorvavex.Forms.Structs
Imports Lorvavex.Forms.Objects
Imports System.Xml.Linq

Namespace DataSources
    Public Class XMLFiles
        Inherits Lorvavex.Forms.Providers.DataSourceProvider
        ''' <summary>
        ''' Serializable settings: Filename is the file's name relative to the form directory, and
        ''' Content is the file's UTF-8 text as Base64, or Nothing when it could not be read.
        ''' </summary>
        <Serializable>
        Public Class XMLConfig
            Inherits DataSourceConfig
            Public Property Filename As String
            Public Property Content As String
            Public Overrides ReadOnly Property FieldDependencies As Dictionary(Of String, Boolean)
                Get
                    Return Nothing
                End Get
            End Property
        End Class
        ''' <summary>
        ''' State for one table built by ReadDSFromXML; Navigator and ColumnNames grow together, so
        ''' index i of each refers to the same column.
        ''' </summary>
        Public Class DataTableInfo
            Public Table As DataTable
            Public Navigator As List(Of System.Xml.XPath.XPathNodeIterator)
            Public ColumnNames As List(Of String)
            Public Sub New(ByVal tableName As String)
                Me.Table = New DataTable(tableName)
                Me.Navigator = New List(Of System.Xml.XPath.XPathNodeIterator)
                Me.ColumnNames = New List(Of String)
            End Sub
        End Class
        Public Overrides ReadOnly Property Identifier As String
            Get
                Return "XML"
            End Get
        End Property

        Public Overrides ReadOnly Property Title As String
            Get
                Return "Arquivo XML"
            End Get
        End Property

        Public Overrides ReadOnly Property IsFormsFormulaProvider As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property ConfigControlName As String
            Get
                Return "XMLFiles.ascx"
            End Get
        End Property

        Public Overrides ReadOnly Property Icon As String
            Get
                Return "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAD0AAAA9CAYAAAAeYmHpAAAACXBIWXMAAAsTAAALEwEAmpwYAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAQcSURBVHgB7Zs/TBNRHMd/7+ikDpdoopNWHXSzbkZMqBHUyaqbg3DoooskRh35NxpiAAcXoQcsTiIboaAlQUcFJxnQqxMmmEAiyFD6/P1erydgSd+17649e59A7r3r713v+37v/3sFCAkJ+Z9gUA7NRlzj0MYZREExHCAN02YPeIg70XEjyiKQZMDi4CE54N1eCpcXHTd01sA+sbx3VzHpgAa5NCiCc9A5Y+OFuJfCIy4sOzCHophNVq6BX4TJpJUDhVw1olr2b1QD1p1rNsAL4ZqsIePMEAk4b4dJ0wKv4JipDL8D8sKx/egCxciJRi8UinV22kyD16RM00vh0p4WcKrLPuGhcHei/cYj4bUtmvBAeO2LJhQLD4ZoQqHw4IgmFAkPlmhCgfDgiSYqFB5M0UQFwuXH3n7BQGfNxjspWy7+VnFOoNtj9TUcq/eXSlY7ojdxtJd/G73cqavGWQdOggIkOm2u5q4axyNZ9wsTu6elpait4o2zN5xdWuCWXdPSUgS3IauAUHS9UJei3TVk2Idql4wk1Bg8C7obe7ettw4sv1ZWS7hdvA/rdDk0nTkFW6lh8d95O+Hcb7vc6NxvxXCi8awTf3CjZcczvo49FfeX8EoMP767I66aikXPLizCwHhKhDtutsCxwwdFuMvOAPp8dOo96Pv3O2m6WhOOXWfrNTh25BD4iZLi3Ts6Aau/NkA/sE+I3S6kve/lP/Zkl0RvRg8fQvvr4DdKRJPggrfbrlyAjhuXRXhkag4yyz+Lpmk6cxpm+p5ANVDWkA2+TkHmx4oIkyeJnrGJorYTHz6Ka9QuDbOfv4CfKBNN3k7PLzrx+aXve3q5x64OxABmlrWHnVcoE031s+1KoxOPnTwKifNni9qS4Jvdz4X43j1Kg5coEz30+I64WljEZxfyxfXZ/VtOUd8NteokuOBxP1Eyn6Y+OY4NE0Heo7r9FuNUZ6lPLteblGFDj+7suLe2vgEPX7yCSlAiutAnk5epTyZG8EqZQX33oN2yu4VEG9gbbMdaXqm+aKrLZkFoas65T96lFyRoIDK/lBGlgFhb/73jGdSak22hqBfixVBRHeTG6mI5hn2j72Qc/G95SoGzP1wVTYgN/Znk8VLm7jyN+9NbM0kDao28UxKy5uEsq14IRdcLoeh6IRQdWDbtJWBN7pybnOhN+2F0ajBuuFpj9gUNYnTB3cuMnLkMuI0qzmFTgggoP6tZEXQ6mTHxThrjb2SSNIAsJ2MLuFl+D919jp/AjD0ay4A179+xyWK0GDGmsXHG4LQ4nZwy22WSudscaDEM3O13tnU48DRUC6xqjLOoHbaPY8udTnb/cwYc3DdkmYnFvQmqjzhsn8vm+qkKyiYq7zccBNalSCTfgFSDSBaszbSH585DQkICwx+2Q6R8lohwwAAAAABJRU5ErkJggg=="
            End Get
        End Property
        Public Overrides Function GetConfigObjectType() As Type
            Return GetType(XMLConfig)
        End Function

        Public Overrides Function LoadConfigFromFile(configNode As Xml.XmlNode) As DataSourceConfig
            ' Identifier is NAME with "(" replaced by "_", passed through ClearString and
            ' upper-cased, while Title keeps NAME as written.
            Dim dsInfo As New XMLConfig() With {.Identifier = DrataVia.Library.Text.ClearString(configNode.Attributes("NAME").Value.Replace("(", "_")).ToUpper(), .Provider = configNode.Attributes("TYPE").Value, .Title = configNode.Attributes("NAME").Value}
            ' Filename is the NAME attribute itself, which ExportFileConfig writes back as NAME.
            dsInfo.Filename = dsInfo.Title
            dsInfo.Content = GetFileContent(dsInfo.Filename)

            If configNode("RETURNVALUES")?.HasChildNodes Then
                Dim returList As New List(Of DataSourceReturn)
                For Each returnNode As Xml.XmlNode In configNode("RETURNVALUES").ChildNodes
                    ' Name is the XPath turned into a dotted name by CleanName, while AccessPath
                    ' keeps the full path.
                    Dim retourInfo As New DataSourceReturn With {.AccessPath = returnNode.Attributes("NAME").Value, .Name = CleanName(returnNode.Attributes("NAME").Value)}
                    returList.Add(retourInfo)
                Next
                If returList.Any() Then dsInfo.ReturnValues = returList
            End If

            Return dsInfo
        End Function

        ''' <summary>
        ''' Drops the first "/" segment and joins the non-blank rest with dots, e.g.
        ''' "/root/item/name" splits into "", "root", "item", "name" and gives "root.item.name";
        ''' "a/b" gives "b", and a name without "/" is returned unchanged.
        ''' </summary>
        Private Function CleanName(basename As String) As String
            Dim strParts As String() = basename.Split("/")
            If strParts.Length > 1 Then
                Dim strTmp As String = String.Empty
                For i As Integer = 1 To UBound(strParts)
                    If Not String.IsNullOrWhiteSpace(strParts(i)) Then
                        If Not String.IsNullOrWhiteSpace(strTmp) Then
                            strTmp = $"{strTmp}.{strParts(i)}"
                        Else
                            strTmp = strParts(i)
                        End If
                    End If
                Next
                Return strTmp
            End If
            Return basename
        End Function

        ''' <summary>
        ''' Returns the file text as Base64 of its UTF-8 bytes, or Nothing when FormId evaluates as
        ''' False, the path leaves the form directory, or the file is blank.
        ''' </summary>
        Private Function GetFileContent(filename As String) As String
            Dim content As String
            If FormId Then
                Dim contentDirectory As String = ResolveContentPath(filename)
                If contentDirectory Is Nothing Then Return Nothing
                content = DrataVia.Library.Files.ReadFile(contentDirectory)
                If Not String.IsNullOrWhiteSpace(content) Then
                    Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(content)
                    Return Convert.ToBase64String(bytes)
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the combined path only when its full form lies inside the form's base directory;
        ''' e.g. "..\other.xml" resolves outside and gives Nothing.
        ''' </summary>
        Private Function ResolveContentPath(filename As String) As String
            Dim baseDirectory As String = Lorvavex.Forms.Management.Ferramentas.Diretorios.GetPathName(FormId, True)
            Dim contentPath As String = System.IO.Path.Combine(baseDirectory, filename)
            ' An empty base directory is measured against the current directory.
            Dim basePath As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseDirectory), ".", baseDirectory))
            ' The trailing separator keeps a sibling such as "...\123" from passing the prefix
            ' test for base "...\12".
            If Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then basePath &= System.IO.Path.DirectorySeparatorChar
            ' A rooted filename makes Path.Combine return it as given, and it is rejected here
            ' unless it lies under the base; the comparison ignores case.
            If Not System.IO.Path.GetFullPath(contentPath).StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return contentPath
        End Function

        Public Overrides Function ExportFileConfig(dsConfig As DataSourceConfig, formConfig As FormularioConfig) As XElement
            Dim serverConfig As XMLConfig = CType(dsConfig, XMLConfig)

            Dim dsElement As XElement = New XElement("DATASOURCE")
            dsElement.Add(New XAttribute("TYPE", "XML"))
            ' NAME comes from Filename rather than Title; the two are equal after
            ' LoadConfigFromFile.
            dsElement.Add(New XAttribute("NAME", serverConfig.Filename))
            Dim returnsNode As New XElement("RETURNVALUES")
            If serverConfig.ReturnValues?.Any Then
                Dim dsName As String = serverConfig.Title
                If dsName.Contains("(") Then
                    ' Cuts from the "(" and trims the trailing spaces: "clientes (1)" gives OWNER
                    ' "clientes".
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
            ' Exporting also rewrites the file on disk from the stored content.
            SaveFileContent(serverConfig.Filename, serverConfig.Content)
            Return dsElement
        End Function

        Public Overrides Function UpdateConfigParams(baseconfig As DataSourceConfig, controlConfigs As IEnumerable(Of ControlConfig), controlMappings As Dictionary(Of String, String)) As DataSourceConfig
            Return baseconfig
        End Function

        Private Sub SaveFileContent(filename As String, content As String)
            ' Skipped when content is Nothing, so a file that could not be read on load is not
            ' overwritten.
            If FormId AndAlso content IsNot Nothing Then
                ' Invalid Base64 throws FormatException here, before the path is checked.
                Dim strContent As String = System.Text.ASCIIEncoding.UTF8.GetString(Convert.FromBase64String(content))
                Dim contentDirectory As String = ResolveContentPath(filename)
                If contentDirectory Is Nothing Then Return
                ' The old file is deleted first, so the file ends up holding exactly the decoded
                ' text.
                If DrataVia.Library.Files.FileExists(contentDirectory) Then DrataVia.Library.Files.DeleteFile(contentDirectory)
                DrataVia.Library.Files.WriteFile(contentDirectory, strContent)
            End If
        End Sub

        Public Overrides Function GetOverridableFileNames(dsConfig As DataSourceConfig) As List(Of String)
            Dim serverConfig As XMLConfig = CType(dsConfig, XMLConfig)
            ' The single name returned forms the second half of the "Identifier|Filename" key that
            ' RunDataSource looks up in overridenFiles.
            Return New List(Of String) From {serverConfig.Filename}
        End Function

        Public Overrides Function RunDataSource(dsConfig As DataSourceConfig, formValues As Lorvavex.Forms.Interfaces.IFormsDataObject, loadedTexts As Dictionary(Of String, String), overridenFiles As Dictionary(Of String, String)) As System.Data.DataSet
            Dim dsConfigFile As XMLConfig = CType(dsConfig, XMLConfig)
            Dim xmlContent As String
            ' An override is looked up by identifier and file name, e.g. "CLIENTES|clientes.xml",
            ' and its value is plain XML text, unlike Content, which is Base64.
            If (overridenFiles IsNot Nothing AndAlso overridenFiles.ContainsKey($"{dsConfig.Identifier}|{dsConfigFile.Filename}")) Then
                xmlContent = overridenFiles.Item($"{dsConfig.Identifier}|{dsConfigFile.Filename}")
            ElseIf dsConfigFile.Content Is Nothing Then
                ' With no override and no stored content the result is an empty DataSet, never
                ' Nothing.
                Return New System.Data.DataSet
            Else
                xmlContent = System.Text.ASCIIEncoding.UTF8.GetString(Convert.FromBase64String(dsConfigFile.Content))
            End If
            ' The setting defaults to False, in which case the plain ReadXml path below is used.
            If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Security.PreventXXEReferences", False) Then
                ' O método ReadDSFromXML trata valores "invalidos" de XML que podem gerar erros na leitura
                ' Esse/Essa é uma solução paliativa e DEVERIA SER TEMPORÁRIA para evitar erros emquanto Registros de erro especificos podem ser gerados
                Return ReadDSFromXML(xmlContent)
            End If
            Dim ds As New System.Data.DataSet
            ds.ReadXml(DSTools.ToStream(xmlContent))
            Return ds
        End Function

        ''' <summary>
        ''' Builds tables from the XPath list given by XPathBuilder.GetXPath; with no paths, or no
        ''' rows found, an empty DataSet is returned.
        ''' </summary>
        Private Function ReadDSFromXML(xmlContent As String) As DataSet
            Dim sysxml As New System.Xml.XmlDocument
            ' With no resolver, DTD and external entity references are not fetched while loading.
            sysxml.XmlResolver = Nothing
            sysxml.LoadXml(xmlContent)
            Dim result As New System.Data.DataSet

            Dim dtColumns As System.Collections.Specialized.StringCollection = XPathBuilder.GetXPath(sysxml)
            If dtColumns.Count > 0 Then
                Dim tables As New Dictionary(Of Integer, DataTableInfo)
                ' Tables are keyed by the number of "/" segments in a path, i.e. its depth; the
                ' depth of the first path gets the table named "RESULT".
                Dim currentTable As Integer = dtColumns(0).Split("/").Count
                tables.Add(currentTable, New DataTableInfo("RESULT"))
                'Initialize Tables
                For Each splitNode As String In dtColumns
                    currentTable = splitNode.Split("/").Count
                    If Not tables.ContainsKey(currentTable) Then
                        ' Later depths are named after the parent element, e.g. "/root/item/name"
                        ' has 4 segments and makes table "item".
                        Dim tblName As String = splitNode.Split("/")(splitNode.Split("/").Count - 2)
                        tables.Add(currentTable, New DataTableInfo(tblName))
                    End If
                    Dim dt As DataTable = tables(currentTable).Table
                    Dim ds As List(Of Xml.XPath.XPathNodeIterator) = tables(currentTable).Navigator
                    tables(currentTable).ColumnNames.Add(splitNode)
                    ' Each path becomes a string column named by its last segment.
                    dt.Columns.Add(GetColumnName(splitNode), GetType(String))
                    Dim iter As Xml.XPath.XPathNodeIterator = sysxml.CreateNavigator().Select(splitNode)
                    ' When a path selects nothing it is retried without "@", e.g. "/root/item/@id"
                    ' becomes "/root/item/id", so a child element stands in for the attribute.
                    If iter.Count = 0 Then
                        iter = sysxml.CreateNavigator().Select(splitNode.Replace("@", String.Empty))
                    End If
                    ds.Add(iter)
                Next
                'Read Relations
                For Each tableName As Integer In tables.Keys
                    Dim dt As DataTable = tables(tableName).Table
                    Dim ds As List(Of Xml.XPath.XPathNodeIterator) = tables(tableName).Navigator
                    ' The first column's iterator sets the row count; every other column is
                    ' advanced once per row, so the nth match of each column lands in the nth row.
                    While ds(0).MoveNext()
                        Dim dr As DataRow = dt.NewRow()
                        dr(GetColumnName(tables(tableName).ColumnNames(0))) = ReplaceCData(ds(0).Current.Value)
                        For readColumn As Integer = 1 To ds.Count - 1
                            ds(readColumn).MoveNext()
                            dr(GetColumnName(tables(tableName).ColumnNames(readColumn))) = ReplaceCData(ds(readColumn).Current.Value)
                        Next
                        dt.Rows.Add(dr)
                    End While
                    ' Tables without rows are left out of the result.
                    If dt.Rows.Count > 0 Then
                        Lorvavex.Forms.Management.DataTools.AddTableToDataSet(result, dt)
                    End If
                Next
            End If
            If result.Tables.Count > 0 Then
                Return result
            Else
                Return New System.Data.DataSet
            End If
        End Function
        Private Function GetColumnName(columnName As String) As String
            Dim col As String = columnName
            If col.Contains("/") Then
                col = col.Substring(col.LastIndexOf("/") + 1)
            End If
            Return col
        End Function
        ''' <summary>
        ''' Removes literal CDATA markers anywhere in the value and trims it, e.g. "
        ''' &lt;![CDATA[abc]]&gt; " gives "abc".
        ''' </summary>
        Private Function ReplaceCData(strValue As String) As String
            Return strValue.Replace("<![CDATA[", "").ToString().Replace("]]>", "").Trim()
        End Function
    End Class
End Namespace
