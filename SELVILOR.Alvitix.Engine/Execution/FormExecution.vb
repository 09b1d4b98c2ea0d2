' Runs published forms: it loads and saves form records, builds a form's field list with default
' values, and fills fields from their data sources. Every call creates its own FormManagement for
' the form id, and the module keeps no shared state between calls. Field lists are built in
' layers: the string overload resolves context defaults, and the record or value overloads then
' copy stored values into each data field under the invariant culture. LoadDataSources and
' GetUpdatedValues both pass through ProcessPendingDataSources. It runs data sources in repeated
' passes until the fields they depend on are filled, then prepares every field's interface.
Imports SELVILOR.Alvitix.Objects
Imports SELVILOR.Alvitix.Management
' Objects and Management both hold a FormField and a PublishedForm; these are the objects.
Imports FormField = SELVILOR.Alvitix.Objects.FormField
Imports PublishedForm = SELVILOR.Alvitix.Objects.PublishedForm
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports SELVILOR.Alvitix.Management.Tools
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.Library.AppInteraction
Imports System.Globalization
Imports System.Threading

Namespace Execution
    Public Module FormExecution

        ''' <summary>
        ''' Takes the "data" object from execInfo, turns it into a name/value dictionary and passes
        ''' it with existingId to FormManagement.GetObject. If "data" is missing, the call fails
        ''' with a NullReferenceException; if it is not a JSON object, the DirectCast throws.
        ''' </summary>
        Public Function GetLoadedObject(formId As Integer, existingId As Integer, fieldsInfo As IEnumerable(Of FormField), execInfo As JObject) As DBBaseObject
            Dim formMng As New FormManagement(formId)
            Dim execInfoObj As Dictionary(Of String, Object) = execInfo.ToObject(Of Dictionary(Of String, Object))()
            Dim data As Dictionary(Of String, Object) = DirectCast(execInfo("data"), JObject).ToObject(Of Dictionary(Of String, Object))()
            Return formMng.GetObject(existingId, fieldsInfo, data)
        End Function

        ''' <summary>
        ''' Reads the primary key through the name from Defaults.GetPKFieldName, upper-cased. A key
        ''' of 42 updates the record and returns 42. A key of 0, or an empty value that CInt turns
        ''' into 0, creates a new record and returns the id from Create.
        ''' </summary>
        Public Function SaveFormData(formId As Integer, compatible As Boolean, formDataObject As DBBaseObject) As Integer
            Dim formMng As New FormManagement(formId)
            Dim id As Integer = CInt(formMng.GetValue(formDataObject, Defaults.GetPKFieldName(compatible).ToUpper))
            If id > 0 Then
                formMng.[Update](formDataObject)
                Return id
            Else
                Return formMng.Create(formDataObject)
            End If
        End Function

        ''' <summary>
        ''' Sets one property through a FormManagement built for this form, so the property name is
        ''' resolved against that form's object.
        ''' </summary>
        Public Sub SetObjectValue(formId As Integer, ByRef formObject As DBBaseObject, propertyName As String, propertyValue As Object)
            Dim formMng As New FormManagement(formId)
            formMng.SetValue(formObject, propertyName, propertyValue)
        End Sub

        ''' <summary>
        ''' Reads one property through a FormManagement built for this form; SaveFormData uses the
        ''' same call to read the primary key.
        ''' </summary>
        Public Function GetObjectValue(formId As Integer, ByRef formObject As DBBaseObject, propertyName As String) As Object
            Dim formMng As New FormManagement(formId)
            Return formMng.GetValue(formObject, propertyName)
        End Function

        Public Function GetXMLData(formId As Integer, loadedItem As DBBaseObject) As String
            Dim formMng As New FormManagement(formId)
            Return formMng.GetXMLData(loadedItem)
        End Function

        ''' <summary>
        ''' Copies values from a loaded record into the DefaultValue of each field's data configs
        ''' and sets Updated on every field that receives a value. The field objects change in
        ''' place, and the same sequence is returned. With no record, the fields come back
        ''' untouched. A form that is Nothing or has id 0 throws only when there is a record.
        ''' </summary>
        Private Function GetFormFields(forminfo As Objects.Form, formFields As IEnumerable(Of FormField), loadedItem As DBBaseObject) As IEnumerable(Of FormField)
            If loadedItem Is Nothing Then Return formFields
            If forminfo Is Nothing OrElse forminfo.Id = 0 Then Throw New ArgumentException(MngGlossary.GetText("errformnotfound"))

            Dim formMng As New FormManagement(forminfo.Id)
            ' Only fields that have at least one data config are visited.
            For Each field As FormField In formFields.Where(Function(f) f.DataFields IsNot Nothing AndAlso f.DataFields.Count > 0).Select(Function(f) f)
                For Each dt As FieldDataConfig In field.DataFields
                    Dim fieldName As String
                    ' The record property name comes from FieldFormat: multiple-valued configs use
                    ' the column name and the rest use the field name. For example, a format of
                    ' "{0}_Date" with the field name "Start" reads "Start_Date".
                    If dt.IsMultiple Then
                        fieldName = String.Format(dt.FieldFormat, field.ColumnName)
                    Else
                        fieldName = String.Format(dt.FieldFormat, field.Name)
                    End If
                    If dt.FieldType = Objects.Constants.FieldTypeValues.DateTime Then
                        ' The stored value must be a boxed Date or Nothing, or the DirectCast
                        ' throws. An empty date leaves the default as it was.
                        Dim d As Date? = DirectCast(formMng.GetValue(loadedItem, fieldName), Date?)
                        If d.HasValue AndAlso d.HasValue Then
                            ' Dates are written in the fixed Defaults.DataTimeFormat. Because the
                            ' caller has set the invariant culture, the text does not depend on
                            ' the user's locale.
                            dt.DefaultValue = d.Value.ToString(Defaults.DataTimeFormat)
                            field.Updated = True
                        End If
                    Else
                        ' Other values use ToString, which follows the thread culture. That is why
                        ' the public overloads switch to the invariant culture first. Nothing
                        ' values are skipped.
                        Dim v As Object = formMng.GetValue(loadedItem, fieldName)
                        If v IsNot Nothing Then
                            dt.DefaultValue = v.ToString
                            field.Updated = True
                        End If
                    End If
                Next
            Next

            Return formFields
        End Function

        ''' <summary>
        ''' Builds the field list for a stored record: it takes the fields with their context
        ''' defaults, loads record itemId with no extra values, and copies the record's values into
        ''' the fields.
        ''' </summary>
        Public Function GetFormFields(formGuid As String, itemId As Integer) As IEnumerable(Of FormField)

            'get form fields with null values
            Dim execCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
            Dim execUICulture As CultureInfo = Thread.CurrentThread.CurrentUICulture
            ' The culture is switched for the whole build so that numbers and dates become
            ' invariant text. The Finally block restores the caller's cultures even when the form
            ' is missing or loading fails.
            Try
                Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
                Thread.CurrentThread.CurrentUICulture = CultureInfo.InvariantCulture
                Dim fields As IEnumerable(Of FormField) = GetFormFields(formGuid)
                Dim forminfo As Objects.Form = Management.Form.GetInfobyGUID(formGuid)
                If forminfo Is Nothing OrElse forminfo.Id = 0 Then Throw New ArgumentException(MngGlossary.GetText("errformnotfound"))

                Dim formMng As New FormManagement(forminfo.Id)
                'get the object
                Dim loadedItem As DBBaseObject = formMng.GetObject(itemId, fields, Nothing)

                Return GetFormFields(forminfo, fields, loadedItem)
            Finally
                Thread.CurrentThread.CurrentCulture = execCulture
                Thread.CurrentThread.CurrentUICulture = execUICulture
            End Try
        End Function

        ''' <summary>
        ''' Builds the field list for an unsaved record: the object is created with id 0 from the
        ''' supplied values, then copied into the fields like a stored record.
        ''' </summary>
        Public Function GetFormFields(formGuid As String, values As System.Collections.Generic.Dictionary(Of String, Object)) As IEnumerable(Of FormField)

            'get form fields with null values
            Dim execCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
            Dim execUICulture As CultureInfo = Thread.CurrentThread.CurrentUICulture
            Try
                Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
                Thread.CurrentThread.CurrentUICulture = CultureInfo.InvariantCulture

                Dim fields As IEnumerable(Of FormField) = GetFormFields(formGuid)
                Dim forminfo As Objects.Form = Management.Form.GetInfobyGUID(formGuid)
                If forminfo Is Nothing OrElse forminfo.Id = 0 Then Throw New ArgumentException(MngGlossary.GetText("errformnotfound"))

                Dim formMng As New FormManagement(forminfo.Id)
                'get the object
                Dim loadedItem As DBBaseObject = formMng.GetObject(0, fields, values)

                Dim formFields As IEnumerable(Of FormField) = GetFormFields(forminfo, fields, loadedItem)
                ' The column name is compared exactly with "ID". The field is only filled when the
                ' values contain the exact key "ID", so another casing of the key is skipped
                ' unless the dictionary was created to ignore case.
                Dim idField As FormField = formFields.Where(Function(r) r.ColumnName = "ID")?.FirstOrDefault
                If idField IsNot Nothing AndAlso values.ContainsKey("ID") Then idField.DefaultValue = values("ID").ToString

                Return formFields

            Finally
                Thread.CurrentThread.CurrentCulture = execCulture
                Thread.CurrentThread.CurrentUICulture = execUICulture
            End Try

        End Function

        ''' <summary>
        ''' Base field list: it throws when the form cannot be found or its engine is not loaded. It
        ''' then replaces every default that starts with "%%", on the field itself and on each of
        ''' its data configs. Each field and data config must have a non-Nothing DefaultValue, or
        ''' StartsWith throws.
        ''' </summary>
        Public Function GetFormFields(formGuid As String) As IEnumerable(Of FormField)

            Dim forminfo As Objects.Form = Management.Form.GetInfobyGUID(formGuid)
            If forminfo Is Nothing OrElse forminfo.Id = 0 Then Throw New ArgumentException(MngGlossary.GetText("errformnotfound"))

            Dim formMng As New FormManagement(forminfo.Id)
            If Not CType(formMng, IAlvitixEngine).IsLoaded Then Throw New ArgumentException(MngGlossary.GetText("errdllnotloaded"))

            'get the object's base properties
            Dim loadedFields As IEnumerable(Of FormField) = CType(formMng, IAlvitixEngine).GetFormFields
            ' The context values must be created before ReplaceContextStrings runs below.
            Tools.CreateContextValues()
            For Each f As FormField In loadedFields
                If f.DefaultValue.StartsWith("%%") Then
                    Dim finalValue As String = Tools.ReplaceContextStrings(f.DefaultValue)
                    ' When a replacement comes back empty or whitespace, the original "%%" text is
                    ' kept instead of blanking the default.
                    If Not String.IsNullOrWhiteSpace(finalValue) Then f.DefaultValue = finalValue
                End If
                For Each dtm As FieldDataConfig In f.DataFields.Where(Function(ff) ff.DefaultValue.StartsWith("%%")).Select(Function(ff) ff)
                    Dim finalValue As String = Tools.ReplaceContextStrings(dtm.DefaultValue)
                    If Not String.IsNullOrWhiteSpace(finalValue) Then dtm.DefaultValue = finalValue
                Next
            Next

            Return loadedFields

        End Function

        ''' <summary>
        ''' Links one field name to one data source id it uses. A field that uses three data sources
        ''' gets three entries, and processing removes each entry once its data source has been
        ''' applied.
        ''' </summary>
        Private Structure DataSourceDependecy

            Public FieldName As String
            Public DataSourceId As Integer

        End Structure

        ''' <summary>
        ''' Fills every field that has data sources. For example, field A with ids 3 and 5 and field
        ''' B with id 5 give the entries (A,3), (A,5) and (B,5) and the distinct pending ids 3 and
        ''' 5. With no ids at all, nothing runs, and PrepareInterface is not called either.
        ''' </summary>
        Public Sub LoadDataSources(fieldsInfo As IEnumerable(Of FormField), Optional overrideDataSources As Dictionary(Of Integer, System.Data.DataTable) = Nothing, Optional replaceCurrentItems As Boolean = False)

            'get all datasources
            Dim pendingDataSourceFields As New List(Of DataSourceDependecy)
            Dim pendingDataSources As New List(Of Integer)
            For Each fInfo As FormField In fieldsInfo.Where(Function(f) f.GetDataSourceIds IsNot Nothing).Select(Function(f) f)
                For Each ds As Integer In fInfo.GetDataSourceIds
                    Dim dsd As New DataSourceDependecy()
                    dsd.FieldName = fInfo.Name
                    dsd.DataSourceId = ds
                    pendingDataSourceFields.Add(dsd)
                    If Not pendingDataSources.Contains(ds) Then pendingDataSources.Add(ds)
                Next
            Next

            If pendingDataSources.Count <> 0 Then ProcessPendingDataSources(pendingDataSources, pendingDataSourceFields, replaceCurrentItems, fieldsInfo, overrideDataSources)

        End Sub

        ''' <summary>
        ''' Reloads the fields affected when triggerName changes and returns their mobile configs,
        ''' including those of fields reached further along the chain. It returns Nothing when the
        ''' trigger is unknown, when no data source depends on it, or when no field outside
        ''' ignoreFields uses those data sources. Past depth 50 it also returns Nothing, which ends
        ''' circular chains.
        ''' </summary>
        Public Function GetUpdatedValues(formId As Integer, triggerName As String, fieldsInfo As IEnumerable(Of FormField), overrideDataSources As Dictionary(Of Integer, System.Data.DataTable), Optional iterationId As Integer = 1, Optional ignoreFields As List(Of String) = Nothing) As List(Of Object)
            WriteTrace($"Get Update Values {formId} / {triggerName}")
            If iterationId > 50 Then Return Nothing 'probable timeout
            'datasources
            Dim dataSources As IEnumerable(Of Objects.DataSource) = Management.DataSource.List(formId, True, Nothing, True)
            'Get triggering field
            triggerName = fieldsInfo.Where(Function(f) f.Name.Equals(triggerName, StringComparison.OrdinalIgnoreCase)).Select(Function(f) f.Name).FirstOrDefault
            If String.IsNullOrWhiteSpace(triggerName) Then Return Nothing
            WriteTrace($"Trigger Name:{triggerName}")
            Dim changedDataSources As List(Of Integer) = dataSources.Where(Function(d) d.HasDependency(triggerName)).Select(Function(d) d.Id).ToList
            'datasource count to track dependants
            If changedDataSources Is Nothing OrElse changedDataSources.Count = 0 Then Return Nothing
            WriteTrace($"DataSources Count:{changedDataSources.Count}")
            'get all dependant fields
            Dim pendingDataSourceFields As New List(Of DataSourceDependecy)
            If ignoreFields Is Nothing Then ignoreFields = New List(Of String)
            For Each fInfo As FormField In fieldsInfo.Where(Function(f) Not ignoreFields.Contains(f.Name) AndAlso HasDataSourceDependency(f.GetDataSourceIds, changedDataSources)).Select(Function(f) f)
                For Each ds As Integer In fInfo.GetDataSourceIds
                    If changedDataSources.Contains(ds) Then pendingDataSourceFields.Add(New DataSourceDependecy() With {.DataSourceId = ds, .FieldName = fInfo.Name})
                Next
            Next
            WriteTrace($"Pending Fields Count:{pendingDataSourceFields.Count}")
            If pendingDataSourceFields.Count = 0 Then Return Nothing

            'load the datasources maintaning track of current items
            Dim newDataSourcesData As New List(Of DataSourceDependecy)
            ' The copy is consumed here because ProcessPendingDataSources removes entries as it
            ' applies them. The original list is still needed to build the result.
            newDataSourcesData.AddRange(pendingDataSourceFields)
            ProcessPendingDataSources(changedDataSources, newDataSourcesData, True, fieldsInfo, overrideDataSources)

            Dim resultList As New List(Of Object)
            Dim updatedFields As New List(Of String)
            ' The ignore list passed down holds the caller's ignored fields plus every field
            ' handled at this level. A deeper call therefore never emits a field twice, and chains
            ' that loop back end.
            updatedFields.AddRange(ignoreFields)
            updatedFields.AddRange(pendingDataSourceFields.Select(Function(f) f.FieldName).ToList)
            ' Grouping by name handles each field once, even when it uses several of the changed
            ' data sources.
            For Each fld As DataSourceDependecy In pendingDataSourceFields.GroupBy(Function(p) p.FieldName).Select(Function(g) g.First())
                Dim triggerField As FormField = fieldsInfo.Where(Function(f) f.Name = fld.FieldName).Select(Function(f) f).FirstOrDefault()
                triggerField.PrepareInterface()
                resultList.Add(triggerField.GetMobileConfig())
                ' The recursion follows each reloaded field, because other data sources may depend
                ' on it in turn. The trigger itself is not followed again.
                If triggerName <> triggerField.Name Then
                    Dim depitems As List(Of Object) = GetUpdatedValues(formId, triggerField.Name, fieldsInfo, overrideDataSources, iterationId + 1, updatedFields)
                    If depitems IsNot Nothing Then resultList.AddRange(depitems)
                End If
            Next
            Return resultList
        End Function

        ''' <summary>
        ''' Adds to fieldNames, which is passed by reference, the name of every field that depends
        ''' on triggerName through the published configuration, directly or through other fields; no
        ''' data source is run. Names already in the list are skipped, and depth is capped at 50.
        ''' For example, if data source 7 depends on A and field B uses source 7, B is added and
        ''' then B's own dependents.
        ''' </summary>
        Public Sub AppendDependentFields(ByRef fieldNames As List(Of String), formInfo As PublishedForm.PublishedConfig, triggerName As String, Optional iterationId As Integer = 1)
            If iterationId > 50 Then Return
            triggerName = formInfo.Fields.Where(Function(f) f.Name.Equals(triggerName, StringComparison.OrdinalIgnoreCase)).Select(Function(f) f.Name).FirstOrDefault
            If String.IsNullOrWhiteSpace(triggerName) Then Return
            'datasource count to track dependants
            Dim changedDataSources As List(Of Integer) = formInfo.DataSources.Where(Function(d) d.HasDependency(triggerName)).Select(Function(d) d.Id).ToList
            'get all dependant fields
            Dim dependantFieldNames As New List(Of String)
            dependantFieldNames.AddRange(fieldNames)
            Dim currentDependants As List(Of String) = formInfo.Fields.Where(Function(f) Not dependantFieldNames.Contains(f.Name) AndAlso HasDataSourceDependency(f.GetDataSourceIds, changedDataSources)).Select(Function(f) f.Name).ToList
            If currentDependants Is Nothing OrElse currentDependants.Count = 0 Then Return
            fieldNames.AddRange(currentDependants)
            For Each f As String In currentDependants
                AppendDependentFields(fieldNames, formInfo, f, iterationId + 1)
            Next

        End Sub

        ''' <summary>
        ''' Returns True when any needed id is in the changed list. A Nothing or empty needed list
        ''' returns False.
        ''' </summary>
        Private Function HasDataSourceDependency(neededDataSources As IEnumerable(Of Integer), changedDataSources As IEnumerable(Of Integer)) As Boolean
            If neededDataSources Is Nothing OrElse neededDataSources.Count = 0 Then Return False
            For Each ds As Integer In neededDataSources
                If changedDataSources.Contains(ds) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Runs in passes. Each pending data source whose dependency fields are all filled, and
        ''' whose parameters resolve, is run (or taken from overrideDataSources). Its table is
        ''' applied to the fields that use it, and those entries are removed. A data source whose
        ''' dependency field still has an unapplied entry waits for a later pass. Passes stop at
        ''' depth 50.
        ''' </summary>
        Private Sub ProcessPendingDataSources(pendingDataSources As List(Of Integer), pendingFields As List(Of DataSourceDependecy), replaceCurrentItems As Boolean, ByRef fieldsInfo As IEnumerable(Of FormField), overrideDataSources As Dictionary(Of Integer, System.Data.DataTable), Optional iterationId As Integer = 1)
            If iterationId > 50 Then Return 'probable timeout
            Dim datasources As New Dictionary(Of Integer, DataTable)
            Dim pendingBoundDS As New List(Of String)
            Dim pendingDS() As Integer = pendingDataSources.ToArray
            ' The name now points to a fresh list that collects the data sources deferred for the
            ' next pass. The list the caller passed in is not modified.
            pendingDataSources = New List(Of Integer)
            Dim treatedDepDS As Boolean = False
            For Each ds As Integer In pendingDS
                'get the datasource
                Dim dsInfo As Objects.DataSource = Management.DataSource.GetInfo(ds, True)
                ' An empty list replaces Nothing so the parameter checks and ToList below always
                ' have a list.
                If dsInfo.Parameters Is Nothing Then dsInfo.Parameters = New List(Of Objects.DataSource.Parameter)
                Dim dependencies As IEnumerable(Of String) = dsInfo.GetDependencyFields
                ' Sets UpdateSources on each field this data source depends on. This happens
                ' whether or not the data source runs in this pass.
                MarkFieldsDependency(dependencies, fieldsInfo)
                If dependencies Is Nothing Then
                    'no field dependency, so it can be executed
                    ReplaceContextValues(dsInfo.Parameters, fieldsInfo)
                    ' A parameter that is still blank or starts with "%" after resolution defers
                    ' the data source. From pass 10 on, this check is skipped, and the data source
                    ' runs with whatever values it has.
                    If iterationId < 10 AndAlso dsInfo.Parameters.Where(Function(p) String.IsNullOrWhiteSpace(p.ExecValue) OrElse p.ExecValue.StartsWith("%")).Any Then
                        pendingDataSources.Add(ds)
                        ' A deferral for parameters counts as progress, so another pass is
                        ' scheduled for it.
                        treatedDepDS = True
                        Continue For
                    End If
                    ' An override table for this id is used instead of running the query.
                    If overrideDataSources IsNot Nothing AndAlso overrideDataSources.ContainsKey(dsInfo.Id) Then
                        datasources.Add(dsInfo.Id, overrideDataSources(dsInfo.Id))
                    Else
                        datasources.Add(dsInfo.Id, dsInfo.ExecuteDataSource(dsInfo.Parameters.ToList, False))
                    End If
                    treatedDepDS = True
                Else
                    ' A dependency is unmet while any field it names still has an entry in
                    ' pendingFields, meaning that field has not yet received its own data source.
                    If pendingFields.Where(Function(p) dependencies.Contains(p.FieldName)).Select(Function(p) p).Any Then
                        pendingDataSources.Add(ds)
                    Else
                        'all dependencies are met, can execute the ds
                        ReplaceContextValues(dsInfo.Parameters, fieldsInfo)
                        If iterationId < 10 AndAlso dsInfo.Parameters.Where(Function(p) String.IsNullOrWhiteSpace(p.ExecValue) OrElse p.ExecValue.StartsWith("%")).Any Then
                            pendingDataSources.Add(ds)
                            treatedDepDS = True
                            Continue For
                        End If
                        If overrideDataSources IsNot Nothing AndAlso overrideDataSources.ContainsKey(dsInfo.Id) Then
                            datasources.Add(dsInfo.Id, overrideDataSources(dsInfo.Id))
                        Else
                            datasources.Add(dsInfo.Id, dsInfo.ExecuteDataSource(dsInfo.Parameters.ToList, False))
                        End If
                        treatedDepDS = True
                    End If
                End If
            Next

            For Each ds As Integer In datasources.Keys
                'find all fields that use this datasource
                For Each fld As DataSourceDependecy In pendingFields.Where(Function(p) p.DataSourceId = ds).Select(Function(p) p).ToArray
                    Dim triggerField As FormField = fieldsInfo.Where(Function(f) f.Name = fld.FieldName).Select(Function(f) f).FirstOrDefault
                    ' replaceCurrentItems decides whether the table replaces the field's current
                    ' items, rather than being combined with them.
                    triggerField.ApplyDataSource(ds, datasources(ds), replaceCurrentItems)
                    pendingFields.Remove(fld)
                Next
            Next
            ' Another pass runs only if this pass ran or deferred something for parameters. If
            ' every remaining data source waits on dependencies and nothing moved, the passes stop
            ' and the fields are prepared as they are.
            If treatedDepDS Then
                If pendingDataSources.Count > 0 OrElse pendingFields.Count > 0 Then
                    ProcessPendingDataSources(pendingDataSources, pendingFields, replaceCurrentItems, fieldsInfo, overrideDataSources, iterationId + 1)
                    ' The Return means PrepareInterface below runs once, in the last pass only.
                    Return
                End If
            End If

            For Each f As FormField In fieldsInfo
                f.PrepareInterface()
            Next
            Return
        End Sub

        ''' <summary>
        ''' Every name must match a field exactly, or FirstOrDefault returns Nothing and the
        ''' assignment throws. A Nothing or empty list does nothing.
        ''' </summary>
        Private Sub MarkFieldsDependency(fieldNames As IEnumerable(Of String), ByRef fieldsInfo As IEnumerable(Of FormField))
            If fieldNames Is Nothing OrElse fieldNames.Count = 0 Then Return
            For Each s As String In fieldNames
                fieldsInfo.Where(Function(f) f.Name = s).Select(Function(f) f).FirstOrDefault.UpdateSources = True
            Next
            Return
        End Sub

        ''' <summary>
        ''' Resolves each parameter in place, in one of three ways. A value starting with "%@" is
        ''' read through a FieldParameter as a field name and property, and the named field, matched
        ''' without regard to case, supplies the value. A value with no "." is used whole as a
        ''' context key. Any other value goes through ReplaceContextStrings. Each ExecValue must be
        ''' non-Nothing beforehand, and a "%@" parameter must name an existing field.
        ''' </summary>
        Private Sub ReplaceContextValues(ByRef dsParams As IList(Of Objects.DataSource.Parameter), fieldsInfo As IEnumerable(Of FormField))

            If dsParams Is Nothing Then Exit Sub
            For Each p As Objects.DataSource.Parameter In dsParams

                If p.ExecValue.StartsWith("%@") Then
                    Dim fieldInfo As New Objects.DataSource.FieldParameter()
                    fieldInfo.ExecValue = p.ExecValue
                    Dim fieldToCheck As FormField = fieldsInfo.Where(Function(f) f.Name.Equals(fieldInfo.FieldName, StringComparison.OrdinalIgnoreCase)).Select(Function(f) f).FirstOrDefault
                    p.ExecValue = fieldToCheck.GetPropertyValue(fieldInfo.FieldProperty)
                Else
                    If Not p.ExecValue.Contains(".") Then
                        p.ExecValue = CStr(DrataVia.Library.Context.GetContextValue(p.ExecValue))
                    Else
                        p.ExecValue = Tools.ReplaceContextStrings(p.ExecValue)
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Stores the current user in the request's items under "WFUser" once per request. It does
        ''' nothing when there is no current user or the key is already present.
        ''' </summary>
        Private Sub CreateAppContext()
            If UserInfoManager.CurrentUser Is Nothing OrElse HttpContext.Current.Items.Contains("WFUser") Then Return
            HttpContext.Current.Items.Add("WFUser", UserInfoManager.CurrentUser)
        End Sub

        ''' <summary>
        ''' Writes to the ASP.NET trace under one fixed category, and does nothing outside a web
        ''' request.
        ''' </summary>
        Private Sub WriteTrace(message As String)
            If System.Web.HttpContext.Current IsNot Nothing Then System.Web.HttpContext.Current.Trace.Write("Alvitix Form Execution", message)
        End Sub

    End Module
End Namespace
