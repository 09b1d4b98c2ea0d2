' Loads the configuration of a child grid for a generated form and drives that grid's data.
' ValidateForm finds the form's directory and reads FormStruct.xml, XMLDatasources.xml and
' XMLConfig.xml, in that order, into one ChildGridConfiguration. That object collects the data
' sources, the field objects and any validation errors, and it stays valid only while no error has
' been appended. Each field object renders its controls inside a DataGrid item, validates posted
' input, copies it back into a DataRow and adds its own stored-procedure parameter. ListChildren
' loads the rows for a parent GUID and decrypts the sensitive columns. ApplyChanges sends each
' pending row to the save or delete procedure and then removes the temporary upload folders.
' Per-control grid settings are read from and written back to the parent form's XML config file.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports System.Web

Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.DataAccess.Controls.DATypes
Imports DrataVia.Monitoring



Friend Module FormGrid

    ''' <summary>
    ''' Entry point for building a configuration. Portal must be non-zero, while area and form must
    ''' be positive, or ArgumentOutOfRangeException is thrown. If the current user's form directory
    ''' does not exist, the caller gets a configuration that holds only the formnotgenerated
    ''' message, so IsValid is False and there are no fields.
    ''' </summary>
    Public Function ValidateForm(portal As Integer, area As Integer, form As Integer, Optional selected As Dictionary(Of String, String) = Nothing) As ChildGridConfiguration

        If portal = 0 Then Throw New ArgumentOutOfRangeException("portal")
        If area <= 0 Then Throw New ArgumentOutOfRangeException("area")
        If form <= 0 Then Throw New ArgumentOutOfRangeException("form")

        Dim path = Ferramentas.Diretorios.GetPathName(portal, area, form, DataTools.CurrentUserId(), True)
        If Not IO.Directory.Exists(path) Then
            Return New ChildGridConfiguration(My.Resources.LocalGlossary.formnotgenerated)
        End If

        Return LoadConfiguration(path, selected)

    End Function

    ''' <summary>
    ''' Resolves portal and area from the form id and delegates to ValidateForm. An unknown form id
    ''' returns Nothing rather than an error-carrying configuration, so callers must check for both
    ''' outcomes.
    ''' </summary>
    Friend Function LoadConfiguration(formid As Integer, Optional selected As Dictionary(Of String, String) = Nothing) As ChildGridConfiguration

        Dim info = ORMForm.GetInfo(formid)
        If info IsNot Nothing Then
            Return ValidateForm(info.PortalId, info.AreaId, formid, selected)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The order of these steps matters. ReadFormStruct creates the configuration, and both later
    ''' readers only act when it is valid. Data sources are parsed before fields because
    ''' OptionsField looks its sources up by name through config.DataSource while it is being
    ''' constructed.
    ''' </summary>
    Private Function LoadConfiguration(path As String, selected As Dictionary(Of String, String)) As ChildGridConfiguration

        Dim baseconfig = ReadFormStruct(path)
        baseconfig = ReadDataSourcesConfig(baseconfig, path)
        baseconfig = ReadFieldsConfig(baseconfig, path, selected)

        Return baseconfig

    End Function

    ''' <summary>
    ''' Reads the form alias, the form id and the three procedure names from FormStruct.xml. Missing
    ''' elements give Nothing for the strings. A missing file returns an error configuration, which
    ''' the next two readers then pass through untouched.
    ''' </summary>
    Private Function ReadFormStruct(path As String) As ChildGridConfiguration

        Dim filepath = IO.Path.Combine(path, "FormStruct.xml")
        If Not IO.File.Exists(filepath) Then
            Return New ChildGridConfiguration(String.Format(My.Resources.LocalGlossary.formconfigfilenotfound, filepath, path))
        End If

        Dim XmlDoc = XElement.Load(filepath)
        Dim alias_ = XmlDoc.Element("Apelido")?.Value
        Dim id = CInt(XmlDoc.Element("Id")?.Value)
        Dim byparent = XmlDoc.Element("ProcGetByParent")?.Value
        Dim save = XmlDoc.Element("ProcSave")?.Value
        Dim delete = XmlDoc.Element("ProcDel")?.Value

        Return ChildGridConfiguration.Create(alias_, id, byparent, save, delete)

    End Function

    ''' <summary>
    ''' A missing XMLConfig.xml returns a new configuration that holds only the not-found message,
    ''' in place of the one passed in. An invalid incoming configuration is returned unchanged.
    ''' </summary>
    Private Function ReadFieldsConfig(config As ChildGridConfiguration, path As String, selected As Dictionary(Of String, String)) As ChildGridConfiguration

        Dim filepath = IO.Path.Combine(path, "XMLConfig.xml")

        If Not IO.File.Exists(filepath) Then
            Return New ChildGridConfiguration(String.Format(My.Resources.LocalGlossary.formconfigfilenotfound, filepath, path))
        End If

        ' config?.IsValid is a nullable Boolean. A Nothing configuration makes the condition
        ' false, so it falls through to the final Return.
        If config?.IsValid Then
            Dim XmlDoc = XElement.Load(filepath)

            ' Every child of Objetos becomes a field in document order, including unsupported
            ' ones. An UnsupportedField appends an error while it is constructed, so config can
            ' become invalid here and the fields are still added.
            Dim fields = XmlDoc.Element("Objetos")?.
                        Elements.Select(Function(field As XElement) BaseField.ParseField(field, config)).ToList()

            ' Collects the Apelido of every element whose Sensivel value is true. DecryptRows
            ' later uses these names to decrypt values read from the database, and ApplyChanges
            ' uses them to encrypt parameters on save.
            config.SensibleFields = XmlDoc.Element("Objetos")?.Elements().
                Where(Function(f) Not String.IsNullOrWhiteSpace(BaseField.SensibleFieldName(f))).Select(Function(f As XElement) BaseField.SensibleFieldName(f)).ToArray()

            ' With no selection dictionary, every field is marked Selected. When one is given,
            ' only the fields it names end up selected.
            Dim selectedclean = True
            If selected?.Any Then
                selectedclean = False
                ' The join keeps only the selection entries whose key equals a field Name and
                ' whose field is not hidden, and it follows the order in which the dictionary
                ' enumerates. For example, selected {Valor: "Total", Nome: "Cliente"} against
                ' fields Nome, Valor and a hidden GUID key adds Valor titled Total, then Nome
                ' titled Cliente, then GUID unselected.
                For Each field In From s In selected Join f In fields On s.Key Equals f.Name Where Not f.Hidden Select f, s
                    Dim selectedField = field.f
                    selectedField.Title = field.s.Value
                    selectedField.Selected = True
                    config.Fields.Add(selectedField)
                    ' Removing the matched field keeps the loop below from adding it a second
                    ' time. Selected fields therefore come first in config.Fields, followed by the
                    ' rest in document order.
                    fields.Remove(selectedField)
                Next
            End If

            For Each field In fields
                ' When a selection was supplied, the remaining fields are added with Selected
                ' False. The Selected getter also checks view permission, so a field set True can
                ' still read False.
                field.Selected = selectedclean
                config.Fields.Add(field)
            Next

            Return config
        End If

        Return config

    End Function

    ''' <summary>
    ''' Finds the first descendant element named after the control in the parent form's XML config.
    ''' Each setting starts from a default: child form 0, insert and update True, delete False. A
    ''' blank element keeps its default, but TryParse overwrites the default when it fails, so
    ''' CanInsert "yes" gives False and FormId "abc" gives 0. Returns Nothing when the file or the
    ''' element is missing.
    ''' </summary>
    Public Function ReadFormGridSettings(parentId As Integer, control As String) As ConfiguredFormGridSettings

        Dim xml = GetXmlConfig(parentId)
        Dim config = xml?.Descendants(control)?.FirstOrDefault

        If config IsNot Nothing Then
            Dim childFormId As Integer = 0
            Dim canInsert As Boolean = True
            Dim canUpdate As Boolean = True
            Dim canDelete As Boolean = False
            Dim facade = config.Element("Facade")?.Value
            Dim value = config.Element("FormId")?.Value
            If Not String.IsNullOrWhiteSpace(value) Then Integer.TryParse(value, childFormId)
            value = config.Element("CanInsert")?.Value
            If Not String.IsNullOrWhiteSpace(value) Then Boolean.TryParse(value, canInsert)
            value = config.Element("CanUpdate")?.Value
            If Not String.IsNullOrWhiteSpace(value) Then Boolean.TryParse(value, canUpdate)
            value = config.Element("CanDelete")?.Value
            If Not String.IsNullOrWhiteSpace(value) Then Boolean.TryParse(value, canDelete)

            ' Fields holds the base64 JSON text written by SaveFormGridSettings. Assigning it to
            ' SerializedFields below decodes it into the Fields dictionary through the structure's
            ' setter.
            Dim fields = config.Element("Fields")?.Value

            Return New ConfiguredFormGridSettings With {.Name = control, .Facade = facade, .ChildFormId = childFormId, .CanInsert = canInsert, .CanUpdate = canUpdate, .CanDelete = canDelete, .SerializedFields = fields}
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Updates an existing control element in place and never creates one. A blank settings name or
    ''' a missing element saves nothing. Each child is removed and added again, so every rewritten
    ''' child moves to the end of the element.
    ''' </summary>
    Public Sub SaveFormGridSettings(parentid As Integer, settings As ConfiguredFormGridSettings)

        If String.IsNullOrWhiteSpace(settings.Name) Then
            Return
        End If

        Dim xml = GetXmlConfig(parentid)
        Dim config = xml?.Descendants(settings.Name)?.FirstOrDefault

        If config IsNot Nothing Then
            ' FormId is always rewritten. Facade is replaced only when the child form id is
            ' positive and the form is found, so otherwise the previous Facade stays.
            config.Element("FormId")?.Remove()
            config.Add(New XElement("FormId", settings.ChildFormId))

            If settings.ChildFormId > 0 Then
                Dim info As Structs.ValueObjects.Formulario = ORMForm.GetInfo(settings.ChildFormId)
                If info IsNot Nothing Then
                    config.Element("Facade")?.Remove()
                    config.Add(New XElement("Facade", info.Apelido))
                End If
            End If

            ' An empty or Nothing Fields dictionary removes the stored field selection entirely.
            ' ReadFormGridSettings then yields Nothing for SerializedFields, which leaves Fields
            ' empty.
            config.Element("Fields")?.Remove()
            If settings.Fields?.Any Then
                config.Add(New XElement("Fields", settings.SerializedFields))
            End If

            config.Element("CanInsert")?.Remove()
            ' Boolean.ToString writes "True" or "False", which Boolean.TryParse in
            ' ReadFormGridSettings reads back.
            config.Add(New XElement("CanInsert", settings.CanInsert.ToString()))

            config.Element("CanUpdate")?.Remove()
            config.Add(New XElement("CanUpdate", settings.CanUpdate.ToString()))

            config.Element("CanDelete")?.Remove()
            config.Add(New XElement("CanDelete", settings.CanDelete.ToString()))

            ' Only the inner control element is passed. SaveXmlConfig climbs to the root and
            ' rewrites the whole file.
            SaveXmlConfig(parentid, config)
        End If

    End Sub

    ''' <summary>
    ''' Returns the parsed root of the form's XMLConfig file for the current user. Returns Nothing
    ''' when the form is unknown or the file does not exist.
    ''' </summary>
    Friend Function GetXmlConfig(formid As Integer) As XElement

        Dim info = ORMForm.GetInfo(formid)
        If info IsNot Nothing Then
            Dim path = Ferramentas.Diretorios.GetPathName(info.PortalId, info.AreaId, formid, DataTools.CurrentUserId(), Ferramentas.Diretorios.TipoArquivo.XMLConfig)

            If IO.File.Exists(path) Then
                Return XElement.Load(path)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the whole tree that contains the given element back to the form's XMLConfig path and
    ''' overwrites the file. The form id must resolve, because info is dereferenced without a check.
    ''' </summary>
    Friend Sub SaveXmlConfig(formid As Integer, xml As XElement)

        Dim info = ORMForm.GetInfo(formid)
        Dim path = Ferramentas.Diretorios.GetPathName(info.PortalId, info.AreaId, formid, DataTools.CurrentUserId(), Ferramentas.Diretorios.TipoArquivo.XMLConfig)

        Dim root As XElement
        root = xml

        ' Callers pass a descendant element, so the loop walks up to the top ancestor to save the
        ' complete document and not just a fragment.
        While root.Parent IsNot Nothing
            root = root.Parent
        End While

        ' When an XDocument is saved to a path, its declaration's encoding sets the file's byte
        ' encoding, so the file is written as ISO-8859-1.
        Dim xmlDoc As XDocument = New XDocument(New XDeclaration("1.0", "ISO-8859-1", String.Empty), root)
        xmlDoc.Save(path)
    End Sub

    ''' <summary>
    ''' Each DATASOURCE element in XMLDatasources.xml is handed to ParseDataSource, which adds the
    ''' source or an error to config. A missing file is not an error, and an invalid configuration
    ''' is returned unchanged.
    ''' </summary>
    Private Function ReadDataSourcesConfig(config As ChildGridConfiguration, path As String) As ChildGridConfiguration

        Dim filepath = IO.Path.Combine(path, "XMLDatasources.xml")

        If config?.IsValid Then
            If IO.File.Exists(filepath) Then
                Dim XmlDoc = XElement.Load(filepath)
                For Each source As XElement In XmlDoc.Descendants("DATASOURCE")
                    BaseFormDataSource.ParseDataSource(source, config)
                Next
            End If
        End If

        Return config

    End Function

    ''' <summary>
    ''' Reverses the SerializedFields getter: base64, then UTF-8 bytes, then a JSON string-to-string
    ''' dictionary. Blank input, bad base64 or bad JSON all return Nothing, because any exception is
    ''' swallowed.
    ''' </summary>
    Friend Function DeserializeFields(fields As String) As Dictionary(Of String, String)

        If Not String.IsNullOrWhiteSpace(fields) Then
            Try
                Dim strfields = Convert.FromBase64String(fields)
                Dim json = System.Text.Encoding.UTF8.GetString(strfields)

                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(json)
            Catch ex As Exception

            End Try
        End If

        Return Nothing
    End Function

    Private Function GetFormConfig(formId As Integer) As Structs.confFormulario
        Return (New DLFormulario).GetInfo_FormID(formId, DataTools.CurrentUserId())
    End Function

    ''' <summary>
    ''' Loads the child rows of one parent record. A form id of zero or less throws. A blank parent
    ''' GUID or a missing get-by-parent procedure returns Nothing. The procedure name comes from the
    ''' form's database configuration for the current user, not from config.ProcGetByParent.
    ''' </summary>
    Friend Function ListChildren(config As ChildGridConfiguration, parent As String) As DataTable

        Dim table As DataTable = Nothing
        If config.FormId <= 0 Then Throw New ArgumentException("O id do formulário deve ser informado")

        Dim formconfig = GetFormConfig(config.FormId)
        If String.IsNullOrWhiteSpace(parent) Then Return table
        If String.IsNullOrWhiteSpace(formconfig?.ProcGetByParent) Then Return table


        Dim command As New DACommand(formconfig.ProcGetByParent) With {.CommandType = CommandType.StoredProcedure}
        command.Parameters.Add(New DAParameter("@ParentGUID", parent, dbGUID))

        table = DAContext.ExecuteDataTable(Structs.Constantes.GetConnectionAlias, command, "")

        If table Is Nothing Then Return table
        ' Decryption runs before any columns are added, so it only touches columns returned by the
        ' procedure. Each sensitive field name must be one of them.
        DecryptRows(table, config)

        ' Fields not stored in the database get extra columns typed by DataType and filled with
        ' DefaultValue. Among the field classes here, only a plain LabelField sets IsInDatabase to
        ' False, because TextField sets it back to True.
        Dim fields = config.Fields.Where(Function(f) Not f.IsInDatabase).Select(Function(f) TryCast(f, BaseField))
        If fields?.Any Then
            For Each field In fields
                table.Columns.Add(New DataColumn(field.Name, field.DataType) With {.DefaultValue = field.DefaultValue})
            Next
        End If

        ' Text fields with a GridFormula and an integer or decimal type become computed DataColumn
        ' expressions. The column must already exist in the procedure's result, and an expression
        ' column becomes read-only.
        Dim textfields = config.Fields.OfType(Of TextField).Where(Function(tf) Not String.IsNullOrWhiteSpace(tf.Formula) AndAlso {dbInteger, dbDecimal}.Contains(tf.DAType)).Select(Function(tf) tf)
        If textfields?.Any Then
            For Each field In textfields
                table.Columns(field.Name).Expression = field.Formula
            Next
        End If

        ' AcceptChanges marks the decrypted values and added columns as original, so only later
        ' user edits give rows an Added, Modified or Deleted state for ApplyChanges.
        table.AcceptChanges()
        Return table

    End Function

    ''' <summary>
    ''' Replaces each sensitive column value in every row with the decrypted form of its string
    ''' text. DBNull becomes an empty string before decryption. The Count checks rely on a non-zero
    ''' count converting to True.
    ''' </summary>
    Private Sub DecryptRows(baseTable As DataTable, config As ChildGridConfiguration)

        If baseTable.Rows.Count Then
            If config.SensibleFields IsNot Nothing AndAlso config.SensibleFields.Count Then
                For Each row As DataRow In baseTable.Rows
                    For Each Field As String In config.SensibleFields
                        row(Field) = Library.Encryption.Decrypt(row(Field).ToString())
                    Next
                Next
            End If
        End If

    End Sub

    Friend Sub ApplyChanges(parent As String, config As ChildGridConfiguration, data As DataTable)

        ' A snapshot array is iterated because AcceptChanges on a Deleted row detaches it from
        ' data.Rows, which would break enumeration of the live collection.
        Dim rows = data?.Rows.Cast(Of DataRow).ToArray()
        Dim tempfiles As New List(Of String)

        If rows IsNot Nothing Then
            For Each row In rows
                Dim command As DACommand = Nothing
                Dim fields As IEnumerable(Of IFormField) = Nothing
                Dim rowfiles As New List(Of String)

                If row.RowState = DataRowState.Deleted Then
                    command = New DACommand(config.ProcDelete) With {.CommandType = CommandType.StoredProcedure}
                    fields = config.Fields.Where(Function(f) f.IsKey)
                ElseIf row.RowState = DataRowState.Added OrElse row.RowState = DataRowState.Modified Then
                    command = New DACommand(config.ProcSave) With {.CommandType = CommandType.StoredProcedure}
                    fields = config.Fields

                    ' A missing or DBNull GUID gets a new one written into the row.
                    ' UploadField.GetFilePath then reuses the same GUID for the row's file
                    ' folders.
                    Dim id = TryCast(row("GUID"), String)
                    If String.IsNullOrWhiteSpace(id) Then
                        id = System.Guid.NewGuid.ToString
                        row("GUID") = id
                    End If

                    command.Parameters.Add(New DAParameter("@GUID", id, dbGUID))
                    command.Parameters.Add(New DAParameter("@ParentGUID", parent, dbGUID))
                End If

                Try
                    If command IsNot Nothing Then
                        ' The current values of a Deleted row cannot be read, so only live rows
                        ' are scanned. The scan runs before CreateParameter because UploadField
                        ' replaces the "##" temporary value in the row with the final stored path.
                        If Not (row.RowState = DataRowState.Deleted) Then

                            For Each column In row.ItemArray
                                If column.ToString.StartsWith("##") Then
                                    rowfiles.Add(column.ToString)
                                End If
                            Next

                        End If

                        For Each field In fields
                            ' Each field adds its own parameter. UnsupportedField and plain
                            ' LabelField add none, and TextField and UploadField add one named
                            ' after the field. Sensitive fields are encrypted inside
                            ' CreateParameter.
                            field.CreateParameter(command, row, config.SensibleFields.Contains(field.Name))
                        Next

                        DAContext.ExecuteNonQuery(Structs.Constantes.GetConnectionAlias, command, "")
                        ' Commits the row after the procedure succeeds: Added and Modified rows
                        ' become Unchanged, and a Deleted row is removed from the table.
                        row.AcceptChanges()
                        tempfiles.AddRange(rowfiles)
                    End If
                Catch unexpected As Exception
                    ' A failing row is logged and keeps its pending row state, and the
                    ' remaining rows are still sent. Temporary paths collected for that row
                    ' are not passed to ClearItemFolder.
                    Monitoring.Events.Raise(EventTypes.ApplicationError, "FormGrid.ApplyChanges()", unexpected.ToString, EventCodes.UnexpectedError, Nothing)
                End Try
            Next
        End If

        ClearItemFolder(tempfiles)
    End Sub

    ''' <summary>
    ''' Each "##" value has its prefix stripped and is mapped to a physical file. The folder
    ''' containing that file is deleted with its contents only when it lies under an UPLOADTEMP
    ''' folder. For example, "##&lt;form path&gt;/UPLOADTEMP/&lt;guid&gt;/a.pdf" removes the
    ''' &lt;guid&gt; folder. MoveTempFile may already have removed it, hence the existence check.
    ''' </summary>
    Private Sub ClearItemFolder(tempFiles As List(Of String))
        If tempFiles IsNot Nothing AndAlso tempFiles.Any Then
            For Each tempfile In tempFiles
                Dim path = IO.Path.GetDirectoryName(HttpContext.Current.Server.MapPath(tempfile.Substring(2)))
                If IsInUploadTemp(path) AndAlso IO.Directory.Exists(path) Then
                    IO.Directory.Delete(path, True)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only the ancestors of the path are tested, not the path itself. ".../UPLOADTEMP/g" returns
    ''' True, while ".../UPLOADTEMP" returns False, so the UPLOADTEMP folder itself is never
    ''' deleted. The name comparison ignores case.
    ''' </summary>
    Private Function IsInUploadTemp(path As String) As Boolean
        If String.IsNullOrWhiteSpace(path) Then Return False
        Dim ancestor = IO.Directory.GetParent(IO.Path.GetFullPath(path))
        While ancestor IsNot Nothing
            If ancestor.Name.Equals("UPLOADTEMP", StringComparison.OrdinalIgnoreCase) Then Return True
            ancestor = ancestor.Parent
        End While
        Return False
    End Function

    ''' <summary>
    ''' A trailing separator is appended to the folder before the prefix test, so sibling names do
    ''' not match. The folder "C:\f\UPLOADTEMP\g" yields "C:\f\UPLOADTEMP\g\", which is not a prefix
    ''' of "C:\f\UPLOADTEMP\g2\x". The comparison ignores case.
    ''' </summary>
    Private Function IsWithinFolder(path As String, folder As String) As Boolean
        Dim fullFolder = IO.Path.GetFullPath(folder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Return IO.Path.GetFullPath(path).StartsWith(fullFolder, StringComparison.OrdinalIgnoreCase)
    End Function

#Region " Datasources "

    ''' <summary>
    ''' Base for a named option source built from a DATASOURCE element. List returns key/value pairs
    ''' read from the source, and the subclasses differ only in where the data comes from.
    ''' </summary>
    <Serializable>
    Friend MustInherit Class BaseFormDataSource

        ''' <summary>
        ''' key and value name the result columns, or for XmlSource the XPath expressions. parent
        ''' supplies the ParentGUID used by "##PARENTGUID##" parameters.
        ''' </summary>
        Friend MustOverride Function List(parent As IFormGrid, key As String, value As String) As IEnumerable(Of KeyValuePair(Of String, String))

        Protected Sub New(xml As XElement)
            _Name = xml.Attribute("NAME")?.Value
            _SourceType = xml.Attribute("TYPE")?.Value
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property SourceType As String
        ''' <summary>
        ''' Builds the matching source subclass from the TYPE attribute, which must match exactly
        ''' and case-sensitively. XML adds an unsupported-source error and creates nothing. Any
        ''' other type is ignored silently. The display name has the form "NAME [TYPE]" and is used
        ''' only in error messages.
        ''' </summary>
        Shared Friend Sub ParseDataSource(xml As XElement, config As ChildGridConfiguration)

            Dim sourcetype = xml.Attribute("TYPE")?.Value
            Dim parameters = xml.Attribute("PARAMETERS")?.Value
            Dim name = (If(xml.Attribute("NAME")?.Value, String.Empty) & String.Format(" [{0}]", sourcetype)).Trim

            ' The one allowed placeholder is swapped out temporarily, so Contains("##") only
            ' detects other placeholders. "...þ##PARENTGUID##" passes, while "...þ##Campo##" adds
            ' an error. The source is still created in either case.
            If Not String.IsNullOrWhiteSpace(parameters) AndAlso parameters.Replace("##PARENTGUID##", "@@PARENTGUID@@").Contains("##") Then
                config.AppendError(String.Format(MngGlossary.GetText("grid_source_not_supported_dep"), name))
            End If

            Dim source As BaseFormDataSource = Nothing

            ' Equals on Nothing yields a Nothing Boolean, which the If treats as False.
            If sourcetype?.Equals("PROCEDURE") Then
                source = New ProcedureSource(xml, config)
            End If

            If sourcetype?.Equals("WEBSERVICE") Then
                source = New WebServiceSource(xml, config)
            End If

            If sourcetype?.Equals("FORMULARIO") Then
                source = New FormSource(xml, config)
            End If

            If sourcetype?.Equals("XML") Then
                config.AppendError(String.Format(MngGlossary.GetText("grid_source_not_supported"), name))
            End If

            If source IsNot Nothing Then
                config.DataSources.Add(source)
            End If

        End Sub

        ''' <summary>
        ''' T is the kind of parameter: DATypes for procedures, the type-name string for web
        ''' services. The delegates let SourceParameter test for boolean and numeric kinds and
        ''' convert the final value. Blank entries, such as the empty one after a trailing ";", are
        ''' skipped.
        ''' </summary>
        Protected Function PrepareParameters(Of T)(parent As IFormGrid, _
                                                   kindParser As Func(Of String, T), _
                                                   checkBool As Func(Of T, Boolean), _
                                                   checkNum As Func(Of T, Boolean), _
                                                   cast As Func(Of T, Object, Object), _
                                                   parameters() As String) As IEnumerable(Of SourceParameter(Of T))
            Dim lista = New List(Of SourceParameter(Of T))

            If parameters?.Any Then
                For Each p In parameters
                    If Not String.IsNullOrWhiteSpace(p) Then
                        Dim param = New SourceParameter(Of T)(p, parent, kindParser, checkBool, checkNum, cast)
                        lista.Add(param)
                    End If
                Next
            End If

            Return lista.AsReadOnly
        End Function

        ''' <summary>
        ''' Missing key or value columns, an empty table or Nothing all give an empty list. Rows
        ''' where either column is DBNull are skipped, and the other values are converted with
        ''' ToString.
        ''' </summary>
        Private Function PrepareResultList(data As DataTable, key As String, value As String) As IEnumerable(Of KeyValuePair(Of String, String))

            Dim result = New List(Of KeyValuePair(Of String, String))

            If data IsNot Nothing AndAlso data.Rows.Count > 0 Then
                If data.Columns.Contains(key) AndAlso data.Columns.Contains(value) Then
                    For Each row As DataRow In data.Rows
                        Dim strkey = If(row.IsNull(key), Nothing, row(key))
                        Dim strvalue = If(row.IsNull(value), Nothing, row(value))

                        If strkey IsNot Nothing AndAlso strvalue IsNot Nothing Then
                            result.Add(New KeyValuePair(Of String, String)(strkey?.ToString, strvalue?.ToString))
                        End If
                    Next
                End If
            End If

            Return result.AsReadOnly
        End Function

        ''' <summary>
        ''' Normalises any source result into a DataTable. A DataSet contributes its first table. A
        ''' string is treated as a single object, not as an enumerable of characters. Any other
        ''' non-enumerable value is wrapped in a one-item list before DataTools.ConvertToDataTable
        ''' runs. Subclasses can only reach this overload, which hands DataTables on to the private
        ''' one.
        ''' </summary>
        Protected Function PrepareResultList(data As Object, key As String, value As String) As IEnumerable(Of KeyValuePair(Of String, String))

            Dim result = New List(Of KeyValuePair(Of String, String))

            If data IsNot Nothing Then
                Dim dt = TryCast(data, DataTable)
                Dim ds = TryCast(data, DataSet)
                Dim list = TryCast(data, IEnumerable)

                If TypeOf data Is String Then
                    list = Nothing
                End If

                If dt Is Nothing AndAlso ds?.Tables.Count > 0 Then
                    dt = ds.Tables(0)
                End If

                If dt Is Nothing AndAlso list Is Nothing Then
                    list = New List(Of Object) From {data}
                End If

                If dt Is Nothing AndAlso list IsNot Nothing Then
                    dt = DataTools.ConvertToDataTable(list, key)
                End If

                If dt IsNot Nothing Then
                    Return PrepareResultList(dt, key, value)
                End If
            End If

            Return result.AsReadOnly
        End Function

        ''' <summary>
        ''' Calls List with the same column for key and value and returns the first key. An empty
        ''' list makes FirstOrDefault return a default pair, whose Key is Nothing.
        ''' </summary>
        Friend Function Read(parent As IFormGrid, key As String) As String
            Dim result = List(parent, key, key)
            If result Is Nothing Then Return Nothing
            Return result.FirstOrDefault().Key
        End Function

        ''' <summary>
        ''' Parses one "þ"-separated parameter definition of the form name þ kind þ size þ raw
        ''' value. Fewer than four parts, or a non-numeric size, throws. With a web service kind
        ''' "System.Int32" and raw "abc", the value is not numeric and becomes NULL, and
        ''' CastParameter then turns the resulting Nothing into 0.
        ''' </summary>
        Public Class SourceParameter(Of T)

            Public Sub New(config As String, parent As IFormGrid, kindParser As Func(Of String, T), checkBool As Func(Of T, Boolean), checkNum As Func(Of T, Boolean), cast As Func(Of T, Object, Object))
                Dim parts As String() = config.Split({"þ"}, StringSplitOptions.None)
                _Name = parts(0)
                _Kind = kindParser.Invoke(parts(1))
                _Size = CInt(parts(2))
                Dim rawValue As String = parts(3)

                If cast Is Nothing Then
                    cast = Function(k, p) p
                End If

                ' Boolean kinds keep any numeric value from -1 to 1 and any placeholder, while
                ' other numbers become NULL. Non-numeric text leaves boolVal at 0, so "2" becomes
                ' NULL but "true" is kept. Numeric kinds keep only numbers and placeholders.
                If Not "NULL".Equals(rawValue, StringComparison.OrdinalIgnoreCase) Then
                    If checkBool(Kind) Then
                        Dim boolVal As Integer = 0
                        If IsNumeric(rawValue) Then
                            Integer.TryParse(rawValue, boolVal)
                        End If

                        If (boolVal < -1 OrElse boolVal > 1) AndAlso Not rawValue.StartsWith("%%") AndAlso Not rawValue.StartsWith("##") Then
                            rawValue = "NULL"
                        End If
                    ElseIf checkNum(Kind) AndAlso Not (IsNumeric(rawValue) Or rawValue.StartsWith("%%") Or rawValue.StartsWith("##")) Then
                        rawValue = "NULL"
                    End If
                End If

                Dim valor As Object = Nothing

                ' "%%" values are expanded from the request context. "##PARENTGUID##" takes the
                ' host grid's ParentGUID, or Nothing without a host. Any other "##" placeholder
                ' gives Nothing. Plain text is passed as it is.
                If Not "NULL".Equals(rawValue, StringComparison.OrdinalIgnoreCase) Then
                    If rawValue.StartsWith("%%") Then
                        valor = Library.Context.ReplaceContextStrs(rawValue)
                    ElseIf rawValue.Equals("##PARENTGUID##", StringComparison.OrdinalIgnoreCase) Then
                        valor = If(parent IsNot Nothing, parent.ParentGUID, Nothing)
                    ElseIf Not rawValue.StartsWith("##") Then
                        valor = rawValue
                    End If

                    ' Only this context value, once its % and # signs are removed, falls back to 0
                    ' when it expands to an empty or Nothing string.
                    If rawValue.Replace("%", String.Empty).Replace("#", String.Empty).Equals("WFLPARAMS.ITEMPROCESSO.ID", StringComparison.OrdinalIgnoreCase) AndAlso String.IsNullOrWhiteSpace(TryCast(valor, String)) Then
                        valor = 0
                    End If
                End If

                ' Without a cast delegate the value passes through unchanged. Kind is available
                ' here because the property was set above.
                Value = cast.Invoke(Kind, valor)
            End Sub

            Public ReadOnly Property Name As String
            Public ReadOnly Property Kind As T
            Public ReadOnly Property Size As Integer
            Public Property Value As Object
        End Class
    End Class

    ''' <summary>
    ''' Calls a stored procedure on its own connection. The procedure name is the NAME attribute up
    ''' to " (", and PARAMETERS holds ";"-separated parameter definitions.
    ''' </summary>
    <Serializable>
    Private Class ProcedureSource
        Inherits BaseFormDataSource

        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml)

            _Connection = xml.Attribute("CONNECTION")?.Value
            _Parameters = xml.Attribute("PARAMETERS")?.Value?.Split(";"c)
            _ProcedureName = Name?.Split({" ("}, StringSplitOptions.None)?.FirstOrDefault              ' Reads Name & separe Type from Name
        End Sub

        Private ReadOnly Property ProcedureName As String
        Private ReadOnly Property Connection As String
        Private ReadOnly Property Parameters As String()

        ''' <summary>
        ''' Parameter kinds are resolved against the source's connection, Nothing values are sent as
        ''' DBNull, and the listed integer and floating kinds count as numeric for SourceParameter's
        ''' checks.
        ''' </summary>
        Friend Overrides Function List(parent As IFormGrid, key As String, value As String) As IEnumerable(Of KeyValuePair(Of String, String))
            Dim command As DACommand = New DACommand(ProcedureName) With {.CommandType = CommandType.StoredProcedure}
            Dim sourceParameters = PrepareParameters(Of DATypes)(parent,
                                                     Function(p) DAContext.GetDAType(Connection, p),
                                                     Function(p) p = dbBoolean,
                                                     Function(p)
                                                         Select Case p
                                                             Case dbByte, dbDouble, DATypes.Int16, dbInteger, dbLong, DATypes.VarNumeric
                                                                 Return True
                                                             Case Else
                                                                 Return False
                                                         End Select
                                                     End Function,
                                                     Function(k, p) If(p Is Nothing, DBNull.Value, p),
                                                     Parameters)
            For Each p In sourceParameters
                Dim param As DAParameter = New DAParameter(p.Name, p.Kind, p.Size) With {.Value = p.Value}
                command.Parameters.Add(param)
            Next

            Dim data As DataTable = DAContext.ExecuteDataTable(Connection, command, "")

            Return PrepareResultList(data, key, value)

        End Function

    End Class

    ''' <summary>
    ''' Calls a web service method and maps its result to option pairs. The URL comes from the URL
    ''' attribute, the method from NAME up to " (", and the authentication mode from a numeric
    ''' AUTHENTICATIONMODE child element.
    ''' </summary>
    <Serializable>
    Private Class WebServiceSource
        Inherits BaseFormDataSource

        Private ReadOnly Property URL As String
        Private ReadOnly Property Method As String
        Private ReadOnly Property AuthenticationMode As Library.WebServices.WebServiceAuthenticationType
        Private ReadOnly Property Username As String
        Private ReadOnly Property Password As String
        Private ReadOnly Property Parameters As String()

        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml)

            _URL = xml.Attribute("URL")?.Value
            _Parameters = xml.Attribute("PARAMETERS")?.Value?.Split(";"c)
            _Method = Name?.Split({" ("}, StringSplitOptions.None)?.FirstOrDefault              ' Reads Name & separe Type from Name

            Dim strmode = xml.Element("AUTHENTICATIONMODE")?.Value
            If Not String.IsNullOrWhiteSpace(strmode) AndAlso IsNumeric(strmode) Then
                _AuthenticationMode = CType(CShort(strmode), Library.WebServices.WebServiceAuthenticationType)

                ' For any mode other than None, the CREDENTIAL attribute is base64 UTF-8 text
                ' split at ":" into user name and password. A decoding or split failure is logged,
                ' and the credentials stay Nothing.
                If AuthenticationMode <> Library.WebServices.WebServiceAuthenticationType.None Then
                    Try
                        Dim base64data = xml.Attribute("CREDENTIAL")?.Value
                        Dim rawdata = Convert.FromBase64String(base64data)
                        Dim stringdata = System.Text.Encoding.UTF8.GetString(rawdata)
                        Dim parts = stringdata.Split(":"c)

                        _Username = parts(0)
                        _Password = parts(1)
                    Catch ex As Exception
                        Monitoring.Events.Raise(EventTypes.EventMessage, "FormGrid WebServiceSource", ex.ToString, EventCodes.WebServiceOK, Nothing)
                    End Try
                End If
            End If

        End Sub

        ''' <summary>
        ''' Kinds are type-name strings matched by substring. The number of prepared parameters must
        ''' equal the method's declared parameter count, or an ApplicationException is thrown. A
        ''' method with no parameter list counts as zero. The result is requested as a DataSet, and
        ''' PrepareResultList reads its first table.
        ''' </summary>
        Friend Overrides Function List(parent As IFormGrid, key As String, valueField As String) As IEnumerable(Of KeyValuePair(Of String, String))
            Dim service = New Library.WebServices(URL, Username, Password, AuthenticationMode, "")

            Dim sourceParameters = PrepareParameters(Of String)(parent, _
                                                     Function(p) p, _
                                                     Function(p) p.Contains("Bool"), _
                                                     Function(p) p.Contains("Byte") OrElse p.Contains("Decimal") OrElse p.Contains("Int13") OrElse p.Contains("Int32") OrElse p.Contains("Int64") OrElse p.Contains("Double") OrElse p.Contains("Single"), _
                                                     AddressOf CastParameter, _
                                                     Parameters)
            Dim methodParams = service.GetParameters(Method)
            Dim expectedParams = 0

            If methodParams IsNot Nothing Then
                expectedParams = methodParams.Count
            End If

            Dim providedParams = sourceParameters.Count

            If expectedParams = providedParams Then
                Dim badparams As Object() = sourceParameters.Select(Function(p) p.Value).ToArray()

                Dim result = service.ExecuteMethod(Method, badparams, Library.WebServices.ReturnTypeDef.DataSet)

                Return PrepareResultList(result, key, valueField)
            Else
                Throw New ApplicationException(String.Format("The method {0} expects {1} params. {2} were provided.", Method, expectedParams, providedParams))
            End If

        End Function

        ''' <summary>
        ''' Converts a value by checking the kind name's substrings in order. SByte is tested before
        ''' Byte because "SByte" contains "Byte": "System.SByte" with "-5" yields -5, where a Byte
        ''' parse would have failed. "UInt32" contains "Int32" and so is parsed as Integer. A failed
        ''' numeric parse returns the Integer 0, not the target type.
        ''' </summary>
        Private Shared Function CastParameter(kind As String, value As Object) As Object

            If kind.Contains("Int16") Then
                Dim parsed As Short = 0
                If Not Short.TryParse(value?.ToString, parsed) Then
                    Return 0
                Else
                    Return parsed
                End If
            ElseIf kind.Contains("Int32") Then
                Dim parsed As Integer = 0
                If Not Integer.TryParse(value?.ToString, parsed) Then
                    Return 0
                Else
                    Return parsed
                End If
            ElseIf kind.Contains("Int64") Then
                Dim parsed As Long = 0
                If Not Long.TryParse(value?.ToString, parsed) Then
                    Return 0
                Else
                    Return parsed
                End If
            ElseIf kind.Contains("Bool") Then
                Dim parsed As Boolean = False
                If Not Boolean.TryParse(value?.ToString, parsed) Then
                    Return False
                Else
                    Return parsed
                End If
            ElseIf kind.Contains("Date") Then
                Dim parsed As Date
                If Not Date.TryParse(value?.ToString, parsed) Then
                    Return Nothing
                Else
                    Return parsed
                End If
            ElseIf kind.Contains("SByte") Then
                Dim parsed As SByte = 0
                If Not SByte.TryParse(value?.ToString, parsed) Then
                    Return 0
                Else
                    Return parsed
                End If
            ElseIf kind.Contains("Byte") Then
                Dim parsed As Byte = 0
                If Not Byte.TryParse(value?.ToString, parsed) Then
                    Return 0
                Else
                    Return parsed
                End If
            ElseIf kind.Contains("Char") Then
                Dim parsed As Char
                If Not Char.TryParse(value?.ToString, parsed) Then
                    Return Nothing
                Else
                    Return parsed
                End If
            ElseIf kind.Contains("Double") Then
                Dim parsed As Double = 0
                If Not Double.TryParse(value?.ToString, parsed) Then
                    Return 0
                Else
                    Return parsed
                End If
            ElseIf kind.Contains("Decimal") Then
                Dim parsed As Decimal = 0
                If Not Decimal.TryParse(value?.ToString, parsed) Then
                    Return 0
                Else
                    Return parsed
                End If
            ElseIf kind.Contains("Single") Then
                Dim parsed As Single = 0
                If Not Single.TryParse(value?.ToString, parsed) Then
                    Return 0
                Else
                    Return parsed
                End If
            Else
                Return value
            End If

        End Function

    End Class

    ''' <summary>
    ''' Runs a script generated once from the DATASOURCE definition when the source is created,
    ''' against the default connection alias. An empty script returns Nothing, and
    ''' OptionsField.Items treats that as no items.
    ''' </summary>
    <Serializable>
    Private Class FormSource
        Inherits BaseFormDataSource

        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml)

            Dim defs As Structs.DataSourceFormConfig = Structs.DataSourceFormConfig.RecuperaConfig(xml)
            _Script = Structs.DataSourceFormConfig.GerarScript(defs)
        End Sub

        Private ReadOnly Property Script As String
        Friend Overrides Function List(parent As IFormGrid, key As String, value As String) As IEnumerable(Of KeyValuePair(Of String, String))
            If Not String.IsNullOrWhiteSpace(Script) Then

                Dim alias_ = Structs.Constantes.GetConnectionAlias
                Dim command = New DACommand(Script)
                Dim data As DataTable = DAContext.ExecuteDataTable(alias_, command, "")

                Return PrepareResultList(data, key, value)
            End If

            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Pairs the nodes selected by the key XPath with those of the value XPath in order. A key with
    ''' no matching value gets an empty string. When GetXml yields Nothing the list is empty.
    ''' </summary>
    <Serializable>
    Private Class XmlSource
        Inherits BaseFormDataSource

        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml)
        End Sub

        Friend Overrides Function List(parent As IFormGrid, key As String, value As String) As IEnumerable(Of KeyValuePair(Of String, String))

            Dim result = New List(Of KeyValuePair(Of String, String))

            Dim xml = GetXml(parent)

            If xml IsNot Nothing Then
                Dim keys = TryCast(xml.XPathEvaluate(key), IEnumerable)?.GetEnumerator()
                Dim values = TryCast(xml.XPathEvaluate(value), IEnumerable)?.GetEnumerator()

                While keys.MoveNext()
                    Dim k As String = ReadValue(keys.Current)
                    Dim v As String = String.Empty
                    If values.MoveNext() Then
                        v = ReadValue(values.Current)
                    End If

                    result.Add(New KeyValuePair(Of String, String)(k, v))
                End While
            End If

            Return result.AsReadOnly

        End Function

        Private Function GetXml(parent As IFormGrid) As XDocument

            Return Nothing

        End Function

        ''' <summary>
        ''' Returns the value of an element or attribute node and an empty string for anything else.
        ''' </summary>
        Private Function ReadValue(o As Object) As String

            Dim result As String = String.Empty
            Dim element = TryCast(o, XElement)
            Dim attribute = TryCast(o, XAttribute)

            Return If(If(element?.Value, attribute?.Value), String.Empty)

        End Function

    End Class
#End Region

#Region " Fields MetaData "

    ''' <summary>
    ''' Common metadata for one field element: Apelido gives the name, Tipo the kind, Acessa and
    ''' Edita the view and edit group lists decoded by DecQueryStr, and TipoCampo the database type.
    ''' The grid interacts with fields only through IFormField.
    ''' </summary>
    <Serializable>
    Private MustInherit Class BaseField
        Implements IFormField

        Private _Parent As IFormGrid
        Protected Property Parent As IFormGrid
            Get
                Return _Parent
            End Get
            Set(value As IFormGrid)
                _Parent = value
            End Set
        End Property
        ''' <summary>
        ''' Mandatory is set only for the exact, case-sensitive text "True"; any other value leaves
        ''' it False.
        ''' </summary>
        Protected Sub New(xml As XElement, config As ChildGridConfiguration)
            Name = xml.Element("Apelido")?.Value
            Kind = xml.Element("Tipo")?.Value
            Dim strMand = xml.Element("Obrigatorio")?.Value
            If strMand IsNot Nothing Then
                Mandatory = strMand.Equals("True")
            End If
            _GroupView = Library.Encryption.DecQueryStr(xml.Element("Acessa")?.Value)
            _GroupEdit = Library.Encryption.DecQueryStr(xml.Element("Edita")?.Value)
            _DatabaseType = xml.Element("TipoCampo")?.Value
            OrderBy = xml.Element("SelecionarPor")?.Value

            ' Combos without an explicit SelecionarPor get "Texto". Any OrderBy other than "Value"
            ' makes PopulateAndBind sort the options by their display text.
            If xml.Element("Tipo")?.Value = "Combo" AndAlso OrderBy Is Nothing Then
                OrderBy = "Texto"
            End If

            IsInDatabase = True
        End Sub

        Private _title As String
        ''' <summary>
        ''' Falls back from the explicit title to the tooltip and then to the name. A blank title
        ''' with tooltip "Valor total" reads as "Valor total". A title set from the selection
        ''' dictionary takes precedence.
        ''' </summary>
        Public Property Title As String Implements IFormField.Title
            Get
                Dim result = _title
                If String.IsNullOrWhiteSpace(result) Then
                    result = ToolTip
                End If

                If String.IsNullOrWhiteSpace(result) Then
                    result = Name
                End If

                Return result
            End Get
            Set(value As String)
                _title = value
            End Set
        End Property

        ''' <summary>
        ''' An empty group list grants access to everyone. Otherwise the current user's role
        ''' membership in the listed groups decides.
        ''' </summary>
        Protected Function CheckPermission(groups As String) As Boolean
            If String.IsNullOrWhiteSpace(groups) OrElse ValdaRex.PortalCore.Security.User.IsInRoles(groups, True, False) Then
                Return True
            Else
                Return False
            End If
        End Function

        Private _GroupView As String
        Protected ReadOnly Property GroupView As String
            Get
                Return _GroupView
            End Get
        End Property

        Private _GroupEdit As String
        Protected ReadOnly Property GroupEdit As String
            Get
                Return _GroupEdit
            End Get
        End Property

        Private _selected As Boolean
        ''' <summary>
        ''' The stored flag is combined with view permission on every read, so a user outside
        ''' GroupView never sees the field as selected.
        ''' </summary>
        Public Property Selected As Boolean Implements IFormField.Selected
            Get
                Return _selected AndAlso CheckPermission(GroupView)
            End Get
            Set(value As Boolean)
                _selected = value
            End Set
        End Property

        Public Property Name As String Implements IFormField.Name
        Public Property Mandatory As Boolean Implements IFormField.Mandatory
        Public Property Kind As String

        ''' <summary>
        ''' Protected here but reachable through IFormField. ReadFieldsConfig uses Hidden to keep
        ''' keys out of the selection, and ApplyChanges uses IsKey to choose the delete parameters.
        ''' </summary>
        Protected Property Hidden As Boolean Implements IFormField.Hidden
        Protected Property IsKey As Boolean Implements IFormField.IsKey
        Protected Property ToolTip As String
        Protected ReadOnly Property DatabaseType As String
        Protected Overridable Property IsInDatabase As Boolean Implements IFormField.IsInDatabase

        Protected OrderBy As String

        Protected Friend Overridable Property DefaultValue As String

        Protected Property RequiresFullPostback As Boolean Implements IFormField.RequiresFullPostback

        Private dbtype As DataAccess.Controls.DATypes?

        ''' <summary>
        ''' Maps TipoCampo case-insensitively: INT, DateTime, Decimal and nVarChar. "int" becomes
        ''' dbInteger. An unrecognised or blank type leaves the cache empty, so it is evaluated
        ''' again on each read and yields dbGUID.
        ''' </summary>
        Protected Friend Overridable ReadOnly Property DAType As DataAccess.Controls.DATypes
            Get
                If Not dbtype.HasValue AndAlso Not String.IsNullOrWhiteSpace(DatabaseType) Then
                    If DatabaseType.Equals("INT", StringComparison.OrdinalIgnoreCase) Then
                        dbtype = dbInteger
                    ElseIf DatabaseType.Equals("DateTime", StringComparison.OrdinalIgnoreCase) Then
                        dbtype = dbDateTime
                    ElseIf DatabaseType.Equals("Decimal", StringComparison.OrdinalIgnoreCase) Then
                        dbtype = dbDecimal
                    ElseIf DatabaseType.Equals("nVarChar", StringComparison.OrdinalIgnoreCase) Then
                        dbtype = dbString
                    End If
                End If

                If dbtype.HasValue Then
                    Return dbtype.Value
                Else
                    Return dbGUID
                End If

            End Get
        End Property

        ''' <summary>
        ''' The CLR column type used when ListChildren adds columns and when ReadDBValue converts
        ''' values. Everything other than integer, datetime and decimal maps to String.
        ''' </summary>
        Protected Friend ReadOnly Property DataType As Type
            Get
                Select Case DAType
                    Case dbInteger
                        Return GetType(Integer)
                    Case dbDateTime
                        Return GetType(DateTime)
                    Case dbDecimal
                        Return GetType(Decimal)
                    Case dbString, dbGUID, dbText, dbNText
                        Return GetType(String)
                    Case Else
                        Return GetType(String)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' A Deleted row only has its Original version, so delete parameters read that version.
        ''' Null becomes DBNull. Other values are converted to DataType: "12" in an INT field
        ''' becomes 12, while "abc" throws, and ApplyChanges then logs the row as failed.
        ''' </summary>
        Protected Function ReadDBValue(row As DataRow) As Object
            Dim original As Object

            original = If(row.RowState = DataRowState.Deleted, row(Name, DataRowVersion.Original), row(Name))

            If original Is Nothing OrElse IsDBNull(original) Then Return DBNull.Value

            Dim type As Type = DataType
            Return Convert.ChangeType(original, type)
        End Function

        ''' <summary>
        ''' An element without ModItemID becomes a KeyField only when it is named Chave and has a PK
        ''' child. A ModItemID listed in SUPPORTED, matched exactly and case-sensitively, goes to
        ''' SupportedField.Create. Every other element becomes an UnsupportedField, which records an
        ''' error.
        ''' </summary>
        Public Shared Function ParseField(field As XElement, config As ChildGridConfiguration) As IFormField

            Dim modid = field.Element("ModItemID")?.Value
            If String.IsNullOrWhiteSpace(modid) Then
                If field.Name.LocalName.Equals("Chave") AndAlso field.Element("PK") IsNot Nothing Then
                    Return New KeyField(field, config)
                End If
            Else
                If SUPPORTED.Contains(modid) Then
                    Return SupportedField.Create(modid, field, config)
                End If
            End If

            Return New UnsupportedField(field, config)
        End Function

        ''' <summary>
        ''' Sensivel is converted with CBool, so "True" or "1" marks the field as sensitive and text
        ''' CBool cannot convert throws. The field then needs an Apelido element.
        ''' </summary>
        Public Shared Function SensibleFieldName(field As XElement) As String

            Dim sensible = field.Element("Sensivel")?.Value
            If Not String.IsNullOrWhiteSpace(sensible) AndAlso CBool(sensible) Then
                Return field.Element("Apelido").Value
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Stores the host grid for later use: OptionsField.Items and UploadField's file paths read
        ''' Parent after this call. Subclasses override this protected method, and the private
        ''' interface implementation forwards to it.
        ''' </summary>
        Protected Overridable Sub CreateControl(container As Control, isReadOnly As Boolean, parent As IFormGrid)
            Me.Parent = parent
        End Sub
        Private Sub IFormField_CreateControl(container As Control, isReadOnly As Boolean, parent As IFormGrid) Implements IFormField.CreateControl
            Me.CreateControl(container, isReadOnly, parent)
        End Sub

        Public MustOverride Sub UpdateData(row As DataRow, item As DataGridItem) Implements IFormField.UpdateData
        Public MustOverride Function Validate(row As DataRow, item As DataGridItem) As Boolean Implements IFormField.Validate
        ''' <summary>
        ''' Adds "@" plus the field name with the converted row value. A sensitive value is sent as
        ''' encrypted text with dbGUID as its type, and DBNull encrypts as an empty string.
        ''' </summary>
        Protected Overridable Sub CreateParameter(cmd As DataAccess.Controls.DACommand, row As DataRow, sensible As Boolean)

            Dim value = ReadDBValue(row)
            Dim parameterType As DataAccess.Controls.DATypes = DAType

            If sensible Then
                value = Library.Encryption.Encrypt(value.ToString(), True)
                parameterType = dbGUID
            End If

            Dim param As New DataAccess.Controls.DAParameter(String.Format("@{0}", Name), value, parameterType)
            cmd.Parameters.Add(param)

        End Sub
        Private Sub IFormField_CreateParameter(cmd As DataAccess.Controls.DACommand, row As DataRow, sensible As Boolean) Implements IFormField.CreateParameter
            Me.CreateParameter(cmd, row, sensible)
        End Sub

    End Class

    ''' <summary>
    ''' Placeholder for a field type the grid cannot handle. Creating it appends "Name [Kind]", or
    ''' "[Kind]" when there is no name, to the configuration errors, which makes the configuration
    ''' invalid. It never validates and sends no parameter.
    ''' </summary>
    <Serializable>
    Private Class UnsupportedField
        Inherits BaseField

        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml, config)

            Dim fieldDesc As String = Name

            If String.IsNullOrWhiteSpace(fieldDesc) Then
                fieldDesc = String.Format("[{0}]", Kind)
            Else
                fieldDesc = String.Format("{0} [{1}]", fieldDesc, Kind)
            End If

            If String.IsNullOrWhiteSpace(fieldDesc) Then
                fieldDesc = String.Format("'{0}'", xml.ToString())
            End If

            config.AppendError(String.Format(MngGlossary.GetText("grid_field_not_supported"), fieldDesc))
        End Sub

        Public Overrides Sub UpdateData(row As DataRow, item As DataGridItem)
        End Sub
        Public Overrides Function Validate(row As DataRow, item As DataGridItem) As Boolean
            Return False
        End Function
        Protected Overrides Sub CreateParameter(cmd As DataAccess.Controls.DACommand, row As DataRow, sensible As Boolean)
        End Sub

    End Class

    <Serializable>
    Private Class KeyField
        Inherits BaseField

        ''' <summary>
        ''' PK must be exactly "True" to make this a key. A missing PK element gives a Nothing
        ''' Boolean, which the If treats as False. Key fields are always hidden.
        ''' </summary>
        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml, config)

            Dim pk = xml.Element("PK")?.Value?.Equals("True")
            If pk Then
                IsKey = True
            End If

            Hidden = True
        End Sub

        ''' <summary>
        ''' Renders the key as a HiddenField bound to the item's column of the same name. A binding
        ''' failure leaves the field empty.
        ''' </summary>
        Protected Overrides Sub CreateControl(container As Control, isReadOnly As Boolean, parent As IFormGrid)
            MyBase.CreateControl(container, isReadOnly, parent)

            Dim ctl As New HiddenField With {.ID = Me.Name}
            AddHandler ctl.DataBinding, Sub(sender, e)
                                            Dim item = CType(ctl.NamingContainer, DataGridItem)
                                            Try
                                                ctl.Value = DataBinder.Eval(item.DataItem, Me.Name)?.ToString()
                                            Catch ex As Exception
                                                ' just ignore
                                            End Try
                                        End Sub
            container.Controls.Add(ctl)
        End Sub

        Public Overrides Sub UpdateData(row As DataRow, item As DataGridItem)
            If Not (row.RowState = DataRowState.Deleted) Then
                ' Define int keys that are null as zero
                If row.IsNull(Name) AndAlso DAType = dbInteger Then
                    row.Item(Name) = 0
                End If

                ' A CodigoUsuario key that is null or zero gets the current user id, but only when
                ' a user is signed in. A non-zero value is kept. The column must hold Integer
                ' values for the DirectCast.
                If Name.Equals("CodigoUsuario", StringComparison.OrdinalIgnoreCase) AndAlso DataTools.CurrentUserId() <> 0 Then
                    If row.IsNull(Name) OrElse DirectCast(row(Name), Integer) = 0 Then
                        row.Item(Name) = DataTools.CurrentUserId()
                    End If
                End If
            End If
        End Sub
        Public Overrides Function Validate(row As DataRow, item As DataGridItem) As Boolean
            Return True
        End Function

    End Class

    <Serializable>
    Private MustInherit Class SupportedField
        Inherits BaseField

        ''' <summary>
        ''' Maps a supported ModItemID to its field class. Every id in SUPPORTED has a case, so
        ''' Nothing is only returned for ids that ParseField never passes here.
        ''' </summary>
        Public Shared Function Create(modid As String, xml As XElement, config As ChildGridConfiguration) As SupportedField

            Select Case modid
                Case FIELD_CHECKBOX
                    Return New CheckboxField(xml, config)
                Case FIELD_DROPDOWN
                    Return New DropdownField(xml, config)
                Case FIELD_LABEL
                    Return New LabelField(xml, config)
                Case FIELD_TEXTBOX
                    Return New TextField(xml, config)
                Case FIELD_RADIO
                    Return New RadioField(xml, config)
                Case FIELD_UPLOAD
                    Return New UploadField(xml, config)
                Case Else
                    Return Nothing
            End Select

        End Function

        ''' <summary>
        ''' The element spelled MaxLenght is parsed with Integer.Parse, so a missing element gives 0
        ''' and non-numeric text throws. A blank tooltip is stored as Nothing so that Title falls
        ''' back to the name.
        ''' </summary>
        Protected Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml, config)

            _MaxLength = Integer.Parse(If(xml.Element("MaxLenght")?.Value, "0"))
            _CssClass = xml.Element("CssClass")?.Value
            ToolTip = xml.Element("ToolTip")?.Value

            If String.IsNullOrWhiteSpace(ToolTip) Then
                ToolTip = Nothing
            End If

        End Sub

        Private _MaxLength As Integer
        Protected ReadOnly Property MaxLength As Integer
            Get
                Return _MaxLength
            End Get
        End Property
        Private _CssClass As String
        Protected ReadOnly Property CssClass As String
            Get
                Return _CssClass
            End Get
        End Property

        Public Overrides Sub UpdateData(row As DataRow, item As DataGridItem)
            ' Does nothing - it cannot change data
        End Sub
    End Class

    ''' <summary>
    ''' Display-only value. Its Text element becomes the DefaultValue, and because it is not stored
    ''' in the database, ListChildren adds a column filled with that text and no save parameter is
    ''' sent.
    ''' </summary>
    <Serializable>
    Private Class LabelField
        Inherits SupportedField

        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml, config)

            DefaultValue = xml.Element("Text")?.Value
            IsInDatabase = False
        End Sub

        Protected Overrides Sub CreateControl(container As Control, isReadOnly As Boolean, parent As IFormGrid)
            MyBase.CreateControl(container, isReadOnly, parent)

            ' Decimal labels get the extra "Valor" class, and every label gets "text" plus the
            ' configured class.
            Dim numberCssClass As String = If(DataType.Name = "Decimal", "Valor", "")

            Dim ctl As New Label With {.CssClass = String.Format("text {0} {1}", CssClass, numberCssClass), .ID = Me.Name}
            AddHandler ctl.DataBinding, Sub(sender, e)
                                            Dim item = CType(ctl.NamingContainer, DataGridItem)
                                            Try
                                                ctl.Text = DataBinder.Eval(item.DataItem, Me.Name)?.ToString()
                                            Catch ex As Exception
                                                ' just ignore
                                            End Try
                                        End Sub
            container.Controls.Add(ctl)
        End Sub

        ''' <summary>
        ''' Works through ITextControl, so the same lookup reads a Label or TextField's TextBox by
        ''' the field name.
        ''' </summary>
        Protected Function ReadText(item As DataGridItem) As String
            Dim label As ITextControl = TryCast(item.FindControl(Name), ITextControl)
            Return If(label Is Nothing, Nothing, label.Text)
        End Function

        Public Overrides Sub UpdateData(row As DataRow, item As DataGridItem)
            ' Writes back only with edit permission and into an existing, writable column. Formula
            ' columns set up by ListChildren are read-only and so are never overwritten.
            If row IsNot Nothing AndAlso item IsNot Nothing AndAlso CheckPermission(GroupEdit) AndAlso row.Table.Columns.Contains(Name) AndAlso Not row.Table.Columns(Name).ReadOnly Then
                Dim value = If(ReadText(item), String.Empty)
                ' VB string equality treats Nothing as "", so an empty control against a DBNull
                ' column compares equal and the row is not marked Modified.
                If Not value = TryCast(row(Name), String) Then
                    row(Name) = value
                End If
            End If
        End Sub

        Public Overrides Function Validate(row As DataRow, item As DataGridItem) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Display-only, so no parameter is added.
        ''' </summary>
        Protected Overrides Sub CreateParameter(cmd As DataAccess.Controls.DACommand, row As DataRow, sensible As Boolean)
        End Sub

    End Class

    ''' <summary>
    ''' Editable value field. It takes its rendering, validation rules and optional grid formula
    ''' from the field element, and it is stored in the database again, unlike its LabelField base.
    ''' </summary>
    <Serializable>
    Private Class TextField
        Inherits LabelField

        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml, config)

            _Placeholder = xml.Element("PlaceHolder")?.Value
            _Mask = xml.Element("Mask")?.Value?.Trim
            _Precision = xml.Element("Precisao")?.Value?.Trim
            ' Precision defaults to "2" and is later converted with Convert.ToInt32, so
            ' non-numeric text throws when the control is built.
            If String.IsNullOrWhiteSpace(Precision) Then
                _Precision = "2"
            End If
            _Range = xml.Element("Range")?.Value?.Trim
            _RegularExpression = xml.Element("ExpressaoRegular")?.Value
            FieldType = xml.Element("TipoCampoDescr")?.Value
            CustomValidation = xml.Element("ValidacaoCustomizada")?.Value
            ' The field stays enabled unless Enabled is exactly "False". ReadOnly applies only for
            ' exactly "True".
            If If(xml.Element("Enabled")?.Value?.Equals("False"), False) Then
                _Enabled = False
            Else
                _Enabled = True
            End If
            Dim isReadOnly = xml.Element("ReadOnly")?.Value?.Equals("True")
            If isReadOnly Then
                _readonly = True
            End If

            IsInDatabase = True

            _Formula = xml.Element("GridFormula")?.Value

            ' Only digits, "/" and ";" are accepted in Range. Anything else, such as a dash or
            ' letters, records an unsupported-field error.
            If Not String.IsNullOrWhiteSpace(Range) AndAlso System.Text.RegularExpressions.Regex.IsMatch(Range, "[^0-9/;]") Then
                config.AppendError(String.Format(MngGlossary.GetText("grid_field_not_supported"), String.Format("{0} [Range={1}]", Name, Range)))
            End If

        End Sub

        Private ReadOnly Property Mask As String
        Private ReadOnly Property Precision As String
        Private ReadOnly Property RegularExpression As String
        Private ReadOnly Property Placeholder As String
        Private _readonly As Boolean
        ''' <summary>
        ''' Also read-only for users outside GroupEdit, even when the element does not set ReadOnly.
        ''' </summary>
        Private ReadOnly Property [ReadOnly] As Boolean
            Get
                Return _readonly OrElse Not CheckPermission(GroupEdit)
            End Get
        End Property
        Private ReadOnly Property Range As String
        Private ReadOnly FieldType As String
        Private ReadOnly CustomValidation As String
        Private _Enabled As Boolean
        Private ReadOnly Property Enabled As Boolean
            Get
                Return _Enabled
            End Get
        End Property
        Private _Formula As String
        Friend ReadOnly Property Formula As String
            Get
                Return _Formula
            End Get
        End Property
        ''' <summary>
        ''' The grid's read-only mode, or the field's own ReadOnly, falls back to LabelField's
        ''' label. Parent is assigned here because the fallback return skips nothing, but the other
        ''' two branches never call the base.
        ''' </summary>
        Protected Overrides Sub CreateControl(container As Control, isReadOnly As Boolean, parent As IFormGrid)
            Me.Parent = parent

            If isReadOnly OrElse Me.ReadOnly Then
                MyBase.CreateControl(container, isReadOnly, parent)
                Return
            End If
            ' Numeric formula fields render an <output> element with data-formula for client-side
            ' calculation. For decimals with a precision above 2, data-type carries that many
            ' zeros: precision 4 builds "0000" and gives "decimal {0,0000}". A precision of 2 or
            ' less gives plain "decimal", and integers get no data-type.
            If Not String.IsNullOrWhiteSpace(Formula) AndAlso (DAType = dbDecimal OrElse DAType = dbInteger) Then
                Dim ctl As HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("output") With {.ID = Me.Name}
                If Not String.IsNullOrWhiteSpace(CssClass) Then
                    ctl.Attributes.Add("class", CssClass)
                End If
                ctl.Attributes.Add("data-formula", Formula)


                Dim zeros = "0"
                If DAType = dbDecimal AndAlso Convert.ToInt32(Precision) > 2 Then
                    For i = 1 To Convert.ToInt32(Precision) - 1
                        zeros &= "0"
                    Next
                    ctl.Attributes.Add("data-type", "decimal {0," & zeros & "}")
                ElseIf DAType = dbDecimal AndAlso Convert.ToInt32(Precision) <= 2 Then
                    ctl.Attributes.Add("data-type", "decimal")
                End If
                AddHandler ctl.DataBinding, Sub(sender, e)
                                                Dim item = CType(ctl.NamingContainer, DataGridItem)
                                                Try
                                                    Dim value = DataBinder.Eval(item.DataItem, Me.Name)?.ToString()
                                                    ctl.InnerText = If(value, String.Empty)
                                                Catch ex As Exception
                                                    ' just ignore
                                                End Try
                                            End Sub
                container.Controls.Add(ctl)
            Else
                ' Editable text box. Its attributes and masks follow the field's rules, and a
                ' DefaultValue prefills the text before binding.
                Dim ctl As New TextBox With {
                    .ID = Me.Name,
                    .CssClass = Me.CssClass,
                    .MaxLength = Me.MaxLength,
                    .[ReadOnly] = Me.[ReadOnly]
                }

                If Not String.IsNullOrWhiteSpace(Placeholder) Then
                    ctl.Attributes.Add("placeholder", Me.Placeholder)
                End If
                If Not String.IsNullOrWhiteSpace(Mask) Then
                    ctl.Attributes.Add("data-mask", Me.Mask)
                End If
                If Not String.IsNullOrWhiteSpace(RegularExpression) Then
                    ctl.Attributes.Add("pattern", Me.RegularExpression)
                End If
                If Mandatory Then
                    ctl.Attributes.Add("required", "required")
                End If
                If Not Enabled Then
                    ctl.Attributes.Add("disabled", "true")
                End If
                If Not String.IsNullOrWhiteSpace(DefaultValue) Then
                    ctl.Text = DefaultValue
                End If
                If Not String.IsNullOrWhiteSpace(CustomValidation) Then
                    If "CPF".Equals(CustomValidation, StringComparison.OrdinalIgnoreCase) Then
                        ctl.Attributes.Add("onKeyPress", "return MaskCPF(this, GetKeyCode(event));")
                    ElseIf "CNPJ".Equals(CustomValidation, StringComparison.OrdinalIgnoreCase) Then
                        ctl.Attributes.Add("onKeyPress", "return MaskCNPJ(this, GetKeyCode(event));")
                        ctl.Attributes.Add("onblur", "this.value = this.value.toUpperCase();")
                    End If
                End If

                ' Date fields get the datepicker class and the UI language. MaxLength is forced to
                ' 16 when TipoCampoDescr is "datetime" and to 10 otherwise, which replaces the
                ' configured length. A two-part Range "a;b" sets the minimum and maximum dates.
                If DAType = dbDateTime Then
                    ctl.Attributes.Add("lang", System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName)
                    ctl.CssClass = String.Format("datepicker {0}", ctl.CssClass)
                    If "datetime".Equals(FieldType, StringComparison.OrdinalIgnoreCase) Then
                        ctl.Attributes.Add("onKeyPress", "return MaskDateTime(this, GetKeyCode(event));")
                        ctl.MaxLength = 16
                    Else
                        ctl.Attributes.Add("onKeyPress", "return MaskDate(this, GetKeyCode(event));")
                        ctl.MaxLength = 10
                    End If
                    If Not String.IsNullOrWhiteSpace(Range) Then
                        Dim parts = Range.Split(";"c)
                        If parts.Length = 2 Then
                            ctl.Attributes.Add("data-mindate", parts(0))
                            ctl.Attributes.Add("data-maxdate", parts(1))
                        End If
                    End If

                ElseIf DAType = dbDecimal Then
                    ' Cultures starting with "EN" switch to the MaskCurrencyEN variant. Precision
                    ' is passed as the number of decimal places.
                    Dim forceen = String.Empty
                    If Library.Settings.CurrentCulture.ToUpper.StartsWith("EN") Then
                        forceen = "EN"
                    End If
                    ctl.Attributes.Add("onKeyPress", String.Format("return MaskCurrency{0}(this, event,{1});", forceen, Precision))
                    ctl.Attributes.Add("data-name", Me.Name)
                ElseIf DAType = dbInteger Then
                    ctl.Attributes.Add("onKeyPress", "return MaskNumber(this, GetKeyCode(event));")
                    ctl.Attributes.Add("data-name", Me.Name)
                End If

                ' Bound text longer than MaxLength is cut: with MaxLength 5, "abcdefgh" shows
                ' "abcde". A Nothing value keeps the existing text.
                AddHandler ctl.DataBinding, Sub(sender, e)
                                                Dim item = CType(ctl.NamingContainer, DataGridItem)
                                                Try
                                                    Dim value = DataBinder.Eval(item.DataItem, Me.Name)?.ToString()
                                                    If ctl.MaxLength > 0 AndAlso Not String.IsNullOrWhiteSpace(value) AndAlso value.Length > ctl.MaxLength Then
                                                        value = value.Substring(0, ctl.MaxLength)
                                                    End If
                                                    ctl.Text = If(value, ctl.Text)
                                                Catch ex As Exception
                                                    ' just ignore
                                                End Try
                                            End Sub
                ' Runs after binding, so an empty bound value is still shown as the DefaultValue.
                AddHandler ctl.PreRender, Sub(sender, e)
                                              If String.IsNullOrWhiteSpace(ctl.Text) AndAlso Not String.IsNullOrWhiteSpace(DefaultValue) Then ctl.Text = DefaultValue
                                          End Sub
                container.Controls.Add(ctl)
            End If
        End Sub

        ''' <summary>
        ''' Numeric formula fields always pass. Other fields are only checked for users with edit
        ''' rights: a mandatory, enabled field must not be blank. A non-blank value must contain a
        ''' match of the pattern, and because Regex.IsMatch is not anchored, "[0-9]" accepts "a1".
        ''' </summary>
        Public Overrides Function Validate(row As DataRow, item As DataGridItem) As Boolean
            If Not String.IsNullOrWhiteSpace(Formula) AndAlso (DAType = dbDecimal OrElse DAType = dbInteger) Then
                Return True 'since it is a formula do not expect it to exist on the database
            End If
            If CheckPermission(GroupEdit) Then
                Dim strvalue = ReadText(item)

                If Me.Mandatory AndAlso Me.Enabled AndAlso String.IsNullOrWhiteSpace(strvalue) Then
                    Return False
                End If

                If Not String.IsNullOrWhiteSpace(strvalue) AndAlso Not String.IsNullOrWhiteSpace(RegularExpression) AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(strvalue, RegularExpression) Then
                    Return False
                End If
            End If
            Return True

        End Function

        ''' <summary>
        ''' Overrides LabelField's no-op, so text fields are saved. The value is read and encrypted
        ''' as in BaseField.
        ''' </summary>
        Protected Overrides Sub CreateParameter(cmd As DataAccess.Controls.DACommand, row As DataRow, sensible As Boolean)

            Dim value = ReadDBValue(row)
            Dim parameterType As DataAccess.Controls.DATypes = DAType

            If sensible Then
                value = Library.Encryption.Encrypt(value.ToString, True)
                parameterType = dbGUID
            End If

            Dim param As New DataAccess.Controls.DAParameter(String.Format("@{0}", Me.Name), value, parameterType)
            cmd.Parameters.Add(param)

        End Sub

    End Class

    ''' <summary>
    ''' Field whose options come from static Items/Item elements or from named data sources: one
    ''' source lists the options, and an optional second source supplies a pre-selected key. Stored
    ''' values hold the selected keys joined with "þ".
    ''' </summary>
    <Serializable>
    Private MustInherit Class OptionsField
        Inherits SupportedField

        Public ItemsDataSource As BaseFormDataSource
        Public ItemsValueField As String
        Public ItemsTextField As String

        Public SelDataSource As BaseFormDataSource
        Public SelSourceField As String

        ''' <summary>
        ''' Options from the source are loaded on first use, with Parent as context, and kept. A
        ''' Nothing result is not cached, so each read queries the source again.
        ''' </summary>
        Private _items As IEnumerable(Of KeyValuePair(Of String, String))
        Protected Property Items As IEnumerable(Of KeyValuePair(Of String, String))
            Get
                If _items Is Nothing AndAlso ItemsDataSource IsNot Nothing Then
                    _items = ItemsDataSource.List(Parent, ItemsValueField, ItemsTextField)
                End If

                Return If(_items, New KeyValuePair(Of String, String)() {})
            End Get
            Set(value As IEnumerable(Of KeyValuePair(Of String, String)))
                _items = value
            End Set
        End Property

        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml, config)

            ' Static items take their key from the Value attribute and their text from the
            ' element. They are only used when at least one Item exists, otherwise the Procedure
            ' element is consulted.
            Dim fields = xml.Element("Items")?.Elements("Item")
            If fields?.Any Then
                Items = fields.[Select](Function(item As XElement) New KeyValuePair(Of String, String)(item.Attribute("Value")?.Value, item.Value))
            Else
                Dim proc = xml.Element("Procedure")
                If proc IsNot Nothing Then
                    ' Sources are found by exact name among those already parsed. An unknown name
                    ' leaves the source Nothing, and its column names are then not read.
                    ItemsDataSource = config.DataSource(proc.Element("NomeProcedure")?.Value)
                    If ItemsDataSource IsNot Nothing Then
                        ItemsValueField = proc.Element("ParametroSaidaValue")?.Value
                        ItemsTextField = proc.Element("ParametroSaidaText")?.Value
                    End If
                    SelDataSource = config.DataSource(proc.Element("NomeProcedureSel")?.Value)
                    If SelDataSource IsNot Nothing Then
                        SelSourceField = proc.Element("ParametroSaidaSel")?.Value
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the first key from the selection source, or Nothing without one.
        ''' </summary>
        Private Function GetSelectedValue() As String
            Return SelDataSource?.Read(Parent, SelSourceField)
        End Function

        ''' <summary>
        ''' With addSelect, a placeholder option with an empty value is added first and the options
        ''' are reordered: OrderBy "Value" sorts by option key, anything else by text. The sorted
        ''' sequence replaces Items, and later reads see it sorted.
        ''' </summary>
        Protected Sub PopulateAndBind(list As ListControl, Optional addSelect As Boolean = False)
            If Mandatory Then
                list.Attributes.Add("required", "required")
            End If
            If addSelect Then
                Dim item As New ListItem(String.Format("[{0}]", MngGlossary.GetText("T103")), String.Empty)
                item.Attributes.Add("class", "select")
                list.Items.Add(item)

                If Not String.IsNullOrWhiteSpace(OrderBy) Then
                    If OrderBy = "Value" Then
                        Items = Items.OrderBy(Function(x) x.Key)
                    Else
                        Items = Items.OrderBy(Function(x) x.Value)
                    End If
                End If

            End If

            Dim selected As String = GetSelectedValue()

            ' The option matching the selection source's key, ignoring case, starts selected. Row
            ' binding below can add further selections.
            For Each readerItem In Items
                Dim litem As New ListItem(readerItem.Value, readerItem.Key)

                If selected?.Equals(readerItem.Key, StringComparison.OrdinalIgnoreCase) Then
                    litem.Selected = True
                End If

                list.Items.Add(litem)
            Next

            ' The row value is split on "þ" and every option whose value is listed is selected.
            ' "1þ3" selects the options 1 and 3 in a CheckBoxList. A dropdown keeps only one
            ' selection.
            AddHandler list.DataBinding, Sub(sender, e)
                                             Dim item = CType(list.NamingContainer, DataGridItem)
                                             Try
                                                 Dim values = DataBinder.Eval(item.DataItem, Me.Name)?.ToString().Split({"þ"}, StringSplitOptions.None)
                                                 If values?.Any Then
                                                     Dim items = list.Items.Cast(Of Object)().Where(Function(litem) values.Contains(CType(litem, ListItem).Value))
                                                     If items?.Any Then
                                                         For Each litem In items
                                                             CType(litem, ListItem).Selected = True
                                                         Next
                                                     End If
                                                 End If
                                             Catch ex As Exception
                                                 ' just ignore
                                             End Try
                                         End Sub
        End Sub

        Protected MustOverride Function OnCreateControl(container As Control, isReadOnly As Boolean) As Control

        ''' <summary>
        ''' Label shown when the field cannot be edited. It reads "-" unless the stored keys map to
        ''' option texts. "1þ3" with options {1: Sim, 3: Talvez} shows "Sim, Talvez".
        ''' </summary>
        Protected Function CreateReadonlyControl(container As Control) As Control
            Dim ctl As New Label With {.CssClass = Me.CssClass, .ID = Me.Name}
            AddHandler ctl.DataBinding, Sub(sender, e)
                                            Dim item = CType(ctl.NamingContainer, DataGridItem)
                                            ctl.Text = "-"
                                            Try
                                                Dim values = DataBinder.Eval(item.DataItem, Me.Name)?.ToString().Split({"þ"}, StringSplitOptions.None)
                                                If values?.Any Then
                                                    Dim selecteditems = Me.Items.Where(Function(bds) values.Contains(bds.Key))
                                                    Dim textvals = selecteditems.Select(Function(kv) kv.Value)
                                                    If textvals?.Any Then
                                                        ctl.Text = String.Join(", ", textvals)
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                ' just ignore
                                            End Try
                                        End Sub
            Return ctl
        End Function

        ''' <summary>
        ''' Nothing is rendered when there are no options. The editable control needs both an
        ''' editable grid and edit permission.
        ''' </summary>
        Protected Overrides Sub CreateControl(container As Control, isReadOnly As Boolean, parent As IFormGrid)
            MyBase.CreateControl(container, isReadOnly, parent)

            If Items?.Any Then
                Dim ctl As Control

                If Not isReadOnly AndAlso CheckPermission(GroupEdit) Then
                    ctl = OnCreateControl(container, isReadOnly)
                Else
                    ctl = CreateReadonlyControl(container)
                End If

                If ctl IsNot Nothing Then
                    container.Controls.Add(ctl)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when the control is not found, and UpdateData then leaves the row alone.
        ''' Selected options with blank values, such as the placeholder, are excluded, and an empty
        ''' selection gives "".
        ''' </summary>
        Protected Function ReadValue(item As DataGridItem) As String

            Dim options As ListControl = TryCast(item.FindControl(Me.Name), ListControl)
            If options Is Nothing Then Return Nothing
            Dim selecteditems = options.Items.Cast(Of Object).Where(Function(litem) CType(litem, ListItem).Selected AndAlso Not String.IsNullOrWhiteSpace(CType(litem, ListItem).Value)).Select(Function(litem) CType(litem, ListItem).Value)?.ToArray()

            If selecteditems?.Any Then
                Return String.Join("þ", selecteditems)
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Writes the joined selection only when it differs from the column's string value, so
        ''' unchanged rows keep their state.
        ''' </summary>
        Public Overrides Sub UpdateData(row As DataRow, item As DataGridItem)
            If (row IsNot Nothing AndAlso item IsNot Nothing) And CheckPermission(GroupEdit) AndAlso row.Table.Columns.Contains(Name) Then
                Dim value = ReadValue(item)
                If value IsNot Nothing AndAlso Not value = TryCast(row(Name), String) Then
                    row(Name) = value
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only mandatory fields for users with edit rights need at least one non-blank option
        ''' selected.
        ''' </summary>
        Public Overrides Function Validate(row As DataRow, item As DataGridItem) As Boolean
            If Mandatory AndAlso CheckPermission(GroupEdit) Then
                Dim value = ReadValue(item)
                Return Not String.IsNullOrWhiteSpace(value)
            Else
                Return True
            End If
        End Function

    End Class

    <Serializable>
    Private Class CheckboxField
        Inherits OptionsField

        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml, config)
        End Sub

        ''' <summary>
        ''' Multi-select list rendered as an unordered list, without a placeholder or sorting.
        ''' </summary>
        Protected Overrides Function OnCreateControl(container As Control, isReadOnly As Boolean) As Control
            Dim list As New CheckBoxList With {.ID = Name, .CssClass = Me.CssClass, .RepeatLayout = RepeatLayout.UnorderedList}
            PopulateAndBind(list, False)
            Return list
        End Function

    End Class

    <Serializable>
    Private Class DropdownField
        Inherits OptionsField

        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml, config)
        End Sub

        ''' <summary>
        ''' Single-select list with a leading placeholder and sorted options.
        ''' </summary>
        Protected Overrides Function OnCreateControl(container As Control, isReadOnly As Boolean) As Control
            Dim list As New DropDownList With {.ID = Name, .CssClass = Me.CssClass}
            PopulateAndBind(list, True)
            Return list
        End Function
    End Class

    ''' <summary>
    ''' Only the constructor is declared, so radio fields render and behave exactly like dropdowns.
    ''' </summary>
    Private Class RadioField
        Inherits DropdownField

        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml, config)

        End Sub

    End Class


    ''' <summary>
    ''' File field saved in two stages. UpdateData stores a posted file under &lt;form
    ''' path&gt;/UPLOADTEMP/&lt;row GUID&gt; and puts "##" plus that virtual path into the row. On
    ''' save, CreateParameter moves the file to &lt;form path&gt;/&lt;row GUID&gt;, optionally
    ''' encrypts it and stores the final path. ApplyChanges then removes what remains of the
    ''' temporary folders.
    ''' </summary>
    Private Class UploadField
        Inherits SupportedField

        Private _Filename As String
        Private ReadOnly Property Filename As String
            Get
                Return _Filename
            End Get
        End Property
        Private _AllowedExtensions As String()
        Private Property AllowedExtensions As String()
            Get
                Return _AllowedExtensions
            End Get
            Set(value As String())
                _AllowedExtensions = value
            End Set
        End Property
        ''' <summary>
        ''' Shared by every upload field and filled once per process: the upload-enabled reader keys
        ''' except "*", uppercased with a leading dot and sorted.
        ''' </summary>
        Private Shared _DefaultExtensions As String()
        Private Shared Property DefaultExtensions As String()
            Get
                Return _DefaultExtensions
            End Get
            Set(value As String())
                _DefaultExtensions = value
            End Set
        End Property
        Public Sub New(xml As XElement, config As ChildGridConfiguration)
            MyBase.New(xml, config)

            _Filename = xml.Element("FileName")?.Value?.Trim
            LoadAllowedExtensions(xml.Element("Extensoes")?.Value?.Trim)

            ' Flagged for a full postback, since the posted file content is needed on the server.
            RequiresFullPostback = True
        End Sub

        ''' <summary>
        ''' Configured extensions are ";"-separated. Each has any "*", "." and whitespace removed,
        ''' is uppercased and is kept only if it is among the defaults. "*.pdf; docx;exe" keeps .PDF
        ''' and .DOCX when EXE is not a default. If nothing remains, the defaults apply.
        ''' </summary>
        Private Sub LoadAllowedExtensions(extensions As String)

            If DefaultExtensions Is Nothing Then
                Dim readers = ValdaRex.Management.Settings.Readers.GetReaders()
                DefaultExtensions = (From r In readers Where r.Value.AllowUpload AndAlso r.Key <> "*" Order By r.Key Select "." & r.Key.ToUpperInvariant()).ToArray()
            End If

            If String.IsNullOrWhiteSpace(extensions) Then
                AllowedExtensions = DefaultExtensions
            Else
                ' Define AllowedExts excluding invalid formats
                Dim allowed = New List(Of String)
                For Each extension In extensions.ToUpperInvariant().Split(";"c).OrderBy(Function(x) x)
                    extension = "." & System.Text.RegularExpressions.Regex.Replace(extension, "[*.\s]+", String.Empty)
                    If DefaultExtensions.Contains(extension) Then
                        allowed.Add(extension)
                    End If
                Next

                If allowed.Count > 0 Then
                    AllowedExtensions = allowed.ToArray()
                Else
                    AllowedExtensions = DefaultExtensions
                End If
            End If

        End Sub

        ''' <summary>
        ''' Compares the uppercased last extension with the allowed list. "Relatorio.pdf" gives
        ''' ".PDF". A name without an extension is never allowed.
        ''' </summary>
        Private Function CanUpload(filename As String) As Boolean

            Dim extension = IO.Path.GetExtension(filename).ToUpperInvariant()
            If Not String.IsNullOrWhiteSpace(extension) Then
                Return AllowedExtensions.Contains(extension)
            End If

            Return False
        End Function

        ''' <summary>
        ''' A mandatory field passes when the hidden field already holds a stored path or a newly
        ''' posted file has an allowed extension. A posted file with a disallowed extension does not
        ''' count.
        ''' </summary>
        Public Overrides Function Validate(row As DataRow, item As DataGridItem) As Boolean
            If Me.Mandatory AndAlso CheckPermission(GroupEdit) AndAlso row.Table.Columns.Contains(Me.Name) Then
                Dim upload = TryCast(item.FindControl(FileUploadName), FileUpload)
                Dim hidden = TryCast(item.FindControl(HiddenFieldName), HiddenField)

                Dim value As String = If(hidden?.Value, String.Empty)
                If upload?.HasFile Then
                    If CanUpload(upload.FileName) Then
                        value = upload.FileName
                    End If
                End If

                Return Not String.IsNullOrWhiteSpace(value)
            Else
                Return True
            End If

        End Function

        Private ReadOnly Property FileUploadName As String
            Get
                Return String.Format("fup_{0}", Name)
            End Get
        End Property
        Private ReadOnly Property HiddenFieldName As String
            Get
                Return String.Format("hd_{0}", Name)
            End Get
        End Property
        Private ReadOnly Property UpdateButtonName As String
            Get
                Return String.Format("btn_{0}", Name)
            End Get
        End Property

        ''' <summary>
        ''' Editable users get a file input with an accept list and a file-name validator. Everyone
        ''' gets a download link and a hidden field holding the stored path. Parent is set first
        ''' because CreateParameter later reads Parent.FormId.
        ''' </summary>
        Protected Overrides Sub CreateControl(container As Control, isReadOnly As Boolean, parent As IFormGrid)
            Me.Parent = parent

            Dim form As New PlaceHolder()
            Dim file As FileUpload = Nothing

            Dim regexp As System.Web.UI.WebControls.RegularExpressionValidator = Nothing

            If Not isReadOnly AndAlso CheckPermission(GroupEdit) Then
                file = New FileUpload With {
                    .ID = Me.FileUploadName,
                    .CssClass = String.Format("file {0}", CssClass).Trim(),
                    .ToolTip = String.Join(", ", AllowedExtensions)
                }

                file.Attributes.Add("accept", String.Join(",", AllowedExtensions))

                ' Choosing a file clicks the grid's element with the frm-grid-update class, found
                ' four ancestor levels up, so the upload is posted at once.
                file.Attributes.Add("onchange", "$(this).parents().eq(4).find('.frm-grid-update')[0].click();")

                If Mandatory Then
                    file.Attributes.Add("required", "required")
                End If

                ' The validator requires allowed name characters followed by one of the extensions
                ' in all-upper or all-lower case. .PDF and .DOCX produce the ending
                ' "(.PDF|.DOCX|.pdf|.docx)$".
                Dim upperExtensions = String.Join("|", AllowedExtensions).ToUpper
                Dim lowerExtensions = String.Join("|", AllowedExtensions).ToLower

                Dim regexpression = String.Format("([0-9A-Za-záàâãéèêíïóôõöúçñÁÀÂÃÉÈÍÏÓÔÕÖÚÇÑ\s_\\.\-\–:])+({0})$",
                                                  upperExtensions & "|" & lowerExtensions)
                regexp = New RegularExpressionValidator With {.ID = String.Format("rev_{0}", Name),
                                                              .ControlToValidate = Me.FileUploadName,
                                                              .ValidationExpression = regexpression}

                regexp.Text = MngGlossary.GetText("erruploadformat")
                regexp.ErrorMessage = MngGlossary.GetText("erruploadformat")
                regexp.Display = ValidatorDisplay.Dynamic

                form.Controls.Add(file)
                form.Controls.Add(regexp)
            End If

            Dim link As New HyperLink With {
                .ID = String.Format("lnk_{0}", Name),
                .CssClass = Me.CssClass,
                .Visible = False
            }
            form.Controls.Add(link)

            Dim field As New HiddenField With {.ID = Me.HiddenFieldName}
            form.Controls.Add(field)

            If form.Controls.Count > 0 Then
                ' When the row holds a path, the link shows its file name and the hidden field
                ' keeps the full value, "##" prefix included, so UpdateData can carry it forward.
                ' The prefix is stripped before any URL is built. Once a file exists, the upload
                ' input is hidden.
                AddHandler form.DataBinding, Sub(sender, e)
                                                 Dim item = CType(form.NamingContainer, DataGridItem)
                                                 Dim value As String = DataBinder.Eval(item.DataItem, Me.Name)?.ToString()

                                                 If Not String.IsNullOrWhiteSpace(value) Then
                                                     link.Visible = True
                                                     Dim filename As String = IO.Path.GetFileName(value)
                                                     link.Text = filename
                                                     field.Value = value

                                                     If value.StartsWith("##") Then
                                                         value = value.Substring(2)
                                                     End If

                                                     ' Paths ending in ".encrypted" use a decrypting URL
                                                     ' for the current user and open in a new tab. Other
                                                     ' files get a download link valid for 15 minutes.
                                                     If value.EndsWith(".encrypted") Then
                                                         link.NavigateUrl = Library.Encryption.GetDecryptFileURL(value, HttpContext.Current.User.Identity.Name)
                                                         link.Target = "_blank"
                                                     Else
                                                         link.NavigateUrl = ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(value, Now.AddMinutes(15), "")
                                                         link.Attributes.Add("download", filename)
                                                     End If

                                                     If file IsNot Nothing Then
                                                         file.Visible = False
                                                     End If
                                                 End If
                                             End Sub
            End If

            container.Controls.Add(form)

        End Sub

        ''' <summary>
        ''' A "##" value is moved from the temporary folder first, and the row column is updated so
        ''' the row keeps the final path after AcceptChanges. A non-string value such as DBNull
        ''' becomes Nothing, and with a sensitive field the path text is encrypted, with Nothing
        ''' treated as "".
        ''' </summary>
        Protected Overrides Sub CreateParameter(cmd As DataAccess.Controls.DACommand, row As DataRow, sensible As Boolean)

            Dim value As String = TryCast(ReadDBValue(row), String)
            If value?.StartsWith("##") Then
                value = MoveTempFile(value, Me.Parent.FormId, row, sensible)
                row.Item(Name) = value
            End If

            Dim parameterType As DataAccess.Controls.DATypes = DAType

            If sensible Then
                value = Library.Encryption.Encrypt(If(value, String.Empty), True)
                parameterType = dbGUID
            End If

            Dim param As New DataAccess.Controls.DAParameter(String.Format("@{0}", Name), value, parameterType)
            cmd.Parameters.Add(param)

        End Sub

        ''' <summary>
        ''' The file must lie inside this row's temporary folder, otherwise ArgumentException is
        ''' thrown and ApplyChanges logs the row without saving it. The file keeps its name in the
        ''' final folder, which is created if needed. The temporary folder is deleted once it holds
        ''' no files.
        ''' </summary>
        Private Function MoveTempFile(value As String, formId As Integer, row As DataRow, sensible As Boolean) As String
            Dim current = HttpContext.Current.Server.MapPath(value.Substring(2))
            Dim tempFolder = HttpContext.Current.Server.MapPath(GetFilePath(formId, row, True))
            If Not IsWithinFolder(current, tempFolder) Then
                Throw New ArgumentException("The uploaded file is not in the temporary folder of the form.", "value")
            End If
            Dim target = GetFilePath(formId, row)
            Dim destination = HttpContext.Current.Server.MapPath(target)
            If Not IO.Directory.Exists(destination) Then
                IO.Directory.CreateDirectory(destination)
            End If
            target = IO.Path.Combine(target, IO.Path.GetFileName(current)).Replace("\", "/")
            destination = HttpContext.Current.Server.MapPath(target)
            If IO.File.Exists(current) Then
                IO.File.Move(current, destination)
            End If

            Dim folder = IO.Path.GetDirectoryName(current)
            If Not IO.Directory.EnumerateFiles(folder).Any Then
                IO.Directory.Delete(folder, True)
            End If

            ' For a sensitive field, the last extension of the name EncryptFile returns is
            ' appended to the virtual path. A returned name ending in ".encrypted" makes
            ' ".../a.pdf" into ".../a.pdf.encrypted", which the download link then detects.
            If sensible Then
                Dim encrypted = Library.Encryption.EncryptFile(destination, True)
                target = String.Format("{0}{1}", target, encrypted.Substring(encrypted.LastIndexOf(".")))
            End If

            Return target
        End Function

        ''' <summary>
        ''' Builds the row's folder as &lt;form path&gt;/&lt;row GUID&gt;, or &lt;form
        ''' path&gt;/UPLOADTEMP/&lt;row GUID&gt; when temporary is set, with forward slashes. A
        ''' missing GUID is created and written into the row, so the temporary and final folders
        ''' always share it.
        ''' </summary>
        Private Shared Function GetFilePath(formid As Integer, row As DataRow, Optional temporary As Boolean = False) As String
            Dim pathname = Ferramentas.Diretorios.GetPathName(formid, False)

            If Not String.IsNullOrWhiteSpace(pathname) Then
                Dim id = TryCast(row("GUID"), String)
                If String.IsNullOrWhiteSpace(id) Then
                    id = System.Guid.NewGuid.ToString
                    row("GUID") = id
                End If

                pathname = IO.Path.Combine(pathname, If(temporary, "UPLOADTEMP", String.Empty), id)
            End If

            Return pathname.Replace("\", "/")
        End Function

        ''' <summary>
        ''' Only a posted file with an allowed extension replaces the stored value. Otherwise the
        ''' hidden field's existing value is written back. An optional configured Filename replaces
        ''' the name but keeps the uploaded extension.
        ''' </summary>
        Public Overrides Sub UpdateData(row As DataRow, item As DataGridItem)
            If row IsNot Nothing AndAlso item IsNot Nothing AndAlso CheckPermission(GroupEdit) AndAlso row.Table.Columns.Contains(Name) Then
                Dim file As FileUpload = TryCast(item.FindControl(FileUploadName), FileUpload)
                Dim hidden As HiddenField = TryCast(item.FindControl(HiddenFieldName), HiddenField)

                Dim value As String = If(hidden?.Value, String.Empty)

                If hidden IsNot Nothing Then
                    If file?.HasFile Then
                        Dim formpath = GetFilePath(Parent.FormId, row, True)
                        Dim filename = file.FileName

                        '#1 Validar extensão do arquivo
                        If CanUpload(filename) Then
                            '#2 Renomear o arquivo de upload
                            If Not String.IsNullOrWhiteSpace(Me.Filename) Then filename = Me.Filename & IO.Path.GetExtension(filename)
                            Dim intopath = IO.Path.Combine(formpath, filename).Replace("\", "/")
                            filename = HttpContext.Current.Server.MapPath(intopath)

                            '#3 Criar o diretório temporário do formulário filho
                            Dim folderpath = IO.Path.GetDirectoryName(filename)
                            If Not IO.Directory.Exists(folderpath) Then
                                IO.Directory.CreateDirectory(folderpath)
                            End If
                            ' An existing file with the same name in the temporary folder gets a
                            ' numbered name, so "a.pdf" becomes "a-1.pdf" when "a.pdf" is taken.
                            If IO.File.Exists(filename) Then
                                filename = NextAvailableFilename(filename)
                                intopath = IO.Path.Combine(formpath, IO.Path.GetFileName(filename)).Replace("\", "/")
                            End If

                            file.SaveAs(filename)

                            ' necessário, pois o valor do campo pode não ter sido alterado e os processos de gravação 
                            ' dependem desta informação
                            intopath = "##" & intopath
                            ' hidden.Value é utilizado no binding do campo para múltiplos registros: os diferentes valores precisam ser mantidos
                            hidden.Value = intopath
                            value = intopath
                        End If
                    End If
                End If

                ' As in LabelField, Nothing and "" compare equal in VB, so an empty value over
                ' DBNull does not mark the row Modified.
                If Not (value = TryCast(row(Name), String)) Then
                    row(Name) = value
                End If
            End If
        End Sub

        ''' <summary>
        ''' Inserts "-{0}" before the extension, so "C:\t\a.pdf" becomes the pattern
        ''' "C:\t\a-{0}.pdf". A path without an extension gets "-{0}" at the end.
        ''' </summary>
        Public Shared Function NextAvailableFilename(path As String) As String

            Const uniquePattern As String = "-{0}"

            ' Short-circuit if no file matches
            If Not IO.File.Exists(path) Then Return path

            ' If a simple call to Path.GetFileNameWithoutExtension() were used
            '   here, the returned string would not include the ending "."
            '   to the left of the extension,
            '   and the path returned would be missing the extension.
            '   Also, Path.ChangeExtension() can't be used, because if
            '   Path.GetExtension(path) returns String.Empty,
            '   then ChangeExtension() strips the filename of its ending "."!
            If IO.Path.HasExtension(path) Then
                Return GetNextFilename(path.Insert(
                    path.LastIndexOf(IO.Path.GetExtension(path)),
                    uniquePattern))
            Else
                Return GetNextFilename(path & uniquePattern)
            End If
        End Function

        ''' <summary>
        ''' Finds a free number by doubling the upper bound and then narrowing by halves, keeping
        ''' min taken and max free. With a-1, a-2 and a-3 existing: max goes 2, then 4, and a-4 is
        ''' free. Pivot 3 exists, so min becomes 3 and the result is a-4. Gaps in the numbering may
        ''' lead to an earlier free number.
        ''' </summary>
        Private Shared Function GetNextFilename(pattern As String) As String

            Dim tmp As String = String.Format(pattern, 1)
            If Not IO.File.Exists(tmp) Then Return tmp ' short-circuit if no matches

            Dim min As Integer = 1, max As Integer = 2

            While IO.File.Exists(String.Format(pattern, max))
                min = max
                max *= 2
            End While

            While max <> min + 1
                Dim pivot As Integer = CInt((max + min) / 2)
                If IO.File.Exists(String.Format(pattern, pivot)) Then
                    min = pivot
                Else
                    max = pivot
                End If
            End While

            Return String.Format(pattern, max)
        End Function

    End Class

#End Region

    ''' <summary>
    ''' ModItemID values that ParseField compares as exact strings. Only the six listed in SUPPORTED
    ''' produce working fields, and every other id becomes an UnsupportedField.
    ''' </summary>
    Private Const FIELD_TEXTBOX = "67076d67-ce44-49f4-adfa-8d36c5c0b779"
    Private Const FIELD_DROPDOWN = "584c7deb-1025-4721-bbbb-40f937cc1617"
    Private Const FIELD_RADIO = "9949beef-d317-4456-89d4-94527291fbd4"
    Private Const FIELD_CHECKBOX = "28c2d99f-3aa8-48ea-bc20-48d12d3074b2"
    Private Const FIELD_UPLOAD = "de8a3aaa-d888-4117-860a-7cde4df3f3e3"
    Private Const FIELD_SUB = "d7bbe01d-a427-42ea-9486-9e609e33c932"
    Private Const FIELD_LABEL = "6eebaba1-68ca-4b76-a6f6-3559880a2e3f"
    Private Const FIELD_SELECTIONBOX = "5abe82cd-ffab-497e-943b-219454a00c88"
    Private Const FIELD_DIV = "7ef7c972-91a5-49ab-82a0-b7afd7aed5b1"
    Private Const FIELD_HTML = "dd374049-07a9-4b86-bd35-7b94441b8ef6"
    Private Const FIELD_GRID = "92887AEB-294D-4C50-9B18-CECB0D305619"

    Private SUPPORTED() As String = {
         FIELD_CHECKBOX, FIELD_DROPDOWN, FIELD_LABEL, FIELD_TEXTBOX, FIELD_RADIO, FIELD_UPLOAD}

    ''' <summary>
    ''' Implemented by the hosting grid. FormId places uploaded files, and ParentGUID fills
    ''' "##PARENTGUID##" data source parameters.
    ''' </summary>
    Public Interface IFormGrid
        ReadOnly Property FormId As Integer
        ReadOnly Property ParentGUID As String
    End Interface

    ''' <summary>
    ''' Contract between the grid and its fields. CreateControl builds each item's controls,
    ''' Validate and UpdateData read posted values into a DataRow, and CreateParameter adds the
    ''' field's value to a save or delete command.
    ''' </summary>
    Public Interface IFormField
        Property Title As String
        Property Selected As Boolean
        ReadOnly Property Name As String
        ReadOnly Property Hidden As Boolean
        ReadOnly Property IsKey As Boolean
        ReadOnly Property IsInDatabase As Boolean
        ReadOnly Property RequiresFullPostback As Boolean
        ReadOnly Property Mandatory As Boolean
        Sub CreateControl(container As Control, isReadOnly As Boolean, parent As IFormGrid)
        Sub UpdateData(row As DataRow, item As DataGridItem)
        Function Validate(row As DataRow, item As DataGridItem) As Boolean
        Sub CreateParameter(cmd As DataAccess.Controls.DACommand, row As DataRow, sensible As Boolean)
    End Interface

    ''' <summary>
    ''' Settings of one child-grid control as stored in the parent form's XML. Fields maps field
    ''' names to grid titles. As a structure it is copied on assignment, so changes made to a copy
    ''' do not reach the original.
    ''' </summary>
    Public Structure ConfiguredFormGridSettings

        Public Property Name As String
        Public Property Facade As String
        Public Property ChildFormId As Integer
        Public Property CanInsert As Boolean
        Public Property CanUpdate As Boolean
        Public Property CanDelete As Boolean
        Public Property Fields As Dictionary(Of String, String)
        ''' <summary>
        ''' The getter returns Fields as base64-encoded UTF-8 JSON, or "" when the dictionary is
        ''' empty or Nothing. The setter decodes through DeserializeFields, and invalid text leaves
        ''' Fields as Nothing.
        ''' </summary>
        Public Property SerializedFields As String
            Set(value As String)
                Fields = DeserializeFields(value)
            End Set
            Get
                If Fields?.Any Then
                    Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(Fields)))
                End If

                Return String.Empty
            End Get
        End Property

    End Structure

    ''' <summary>
    ''' Result of loading a child form. It holds the form's identity and procedures, the parsed data
    ''' sources and fields, the sensitive field names and the errors collected while loading.
    ''' </summary>
    <Serializable>
    Public Class ChildGridConfiguration

        Public Sub New()
            _ValidationErrors = New List(Of String)
        End Sub

        ''' <summary>
        ''' Creates an error-only configuration. Called with no arguments, the error list is empty
        ''' and IsValid is True. An explicit Nothing array leaves ValidationErrors as Nothing, which
        ''' also counts as valid and makes AppendError a no-op.
        ''' </summary>
        Public Sub New(ParamArray errors As String())
            _ValidationErrors = If(errors Is Nothing, Nothing, errors.ToList())
        End Sub

        Private Sub New(formalias As String, id As Integer, byparent As String, save As String, delete As String)
            Me.New()
            Me.FormAlias = formalias
            Me.FormId = id
            Me.ProcGetByParent = byparent
            Me.ProcSave = save
            Me.ProcDelete = delete
        End Sub

        Friend Shared Function Create(formalias As String, id As Integer, byparent As String, save As String, delete As String) As ChildGridConfiguration
            Return New ChildGridConfiguration(formalias, id, byparent, save, delete)
        End Function

        ''' <summary>
        ''' Valid means no errors have been recorded. ReadDataSourcesConfig and ReadFieldsConfig
        ''' skip their work on an invalid configuration.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Me.ValidationErrors Is Nothing OrElse Not Me.ValidationErrors.Any
            End Get
        End Property

        Public Property SensibleFields As String()
        Public ReadOnly Property ValidationErrors As IEnumerable(Of String)
        Public ReadOnly Property Fields As IList(Of IFormField) = New List(Of IFormField)

        Friend ReadOnly Property DataSources As IList(Of BaseFormDataSource) = New List(Of BaseFormDataSource)
        Friend Function DataSource(name As String) As BaseFormDataSource
            ' Returns the first source whose Name equals the given name exactly, or Nothing when
            ' there is none.
            Return Me.DataSources?.FirstOrDefault(Function(f) f.Name.Equals(name))
        End Function
        ''' <summary>
        ''' Blank messages are ignored. Adding works through an IList cast because ValidationErrors
        ''' is exposed as read-only IEnumerable.
        ''' </summary>
        Friend Sub AppendError(message As String)
            If Not String.IsNullOrWhiteSpace(message) Then
                TryCast(Me.ValidationErrors, IList(Of String))?.Add(message)
            End If
        End Sub
        ' Alias do Formulário filho
        Public ReadOnly FormAlias As String

        ' ID do formulário filho
        Public ReadOnly FormId As Integer

        ''' <summary>
        ''' ApplyChanges uses ProcSave and ProcDelete, while ListChildren reads its get-by-parent
        ''' procedure from the form's database configuration.
        ''' </summary>
        Public ReadOnly ProcGetByParent As String
        Public ReadOnly ProcSave As String
        Public ReadOnly ProcDelete As String

    End Class

End Module
