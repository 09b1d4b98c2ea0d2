' Checks a form's field configuration against the live database table and then builds and runs the
' SQL that creates, drops or alters that table. PrepareCreation turns the comparison into
' user-facing messages, with AppendDBChanges comparing column by column, and CreateDatabase
' refuses to run if any message is an error. CreateDatabase then picks a create, drop-plus-create
' or alter script, splits it on separator lines and runs the pieces in one transaction. All script
' text comes from one resource set, Oracle or SQL Server, chosen on first use and cached in a
' module field that every script builder shares.
Imports System.Text
Imports SELVILOR.Alvitix.Objects.Constants
Imports SELVILOR.Alvitix.Objects
Imports System.Text.RegularExpressions

Public Module DatabaseCreation
    ''' <summary>
    ''' Cached resource set of SQL templates, filled lazily by GetResourceManager and never reset,
    ''' so the dialect chosen on the first call stays for the life of the process.
    ''' </summary>
    Private _resourceManager As Resources.ResourceManager

    Public Function TableExists(ByVal tableName As String, Optional ByVal connectionAlias As String = Nothing) As Boolean
        ' A blank or missing alias falls back to the module's default connection, the same one the
        ' script builders use.
        If (String.IsNullOrWhiteSpace(connectionAlias)) Then
            connectionAlias = Constants.AlvitixDBName
        End If
        Return DrataVia.DataAccess.DAContext.TableExists(connectionAlias, tableName)
    End Function

    Public Function TableOverride(ByVal formId As Integer, ByVal tableName As String, Optional ByVal connectionAlias As String = Nothing) As Boolean
        If (String.IsNullOrWhiteSpace(connectionAlias)) Then
            connectionAlias = Constants.AlvitixDBName
        End If
        ' A form flagged ExistingTable never allows an override, so its table is never dropped and
        ' recreated; otherwise an override is allowed exactly when the table holds no rows.
        If (Management.Form.GetInfo(formId).ExistingTable) Then
            Return False
        Else
            Return Not DrataVia.DataAccess.DAContext.TableHasContent(connectionAlias, tableName)
        End If
    End Function

    ''' <summary>
    ''' Returns the messages shown before creation; CreateDatabase aborts if any of them has Type
    ''' Error, so an exception here becomes a blocking error message rather than propagating.
    ''' </summary>
    Public Function PrepareCreation(ByVal formId As Integer) As IEnumerable(Of ConfigurationResultMessage)
        Dim returnValue As New List(Of ConfigurationResultMessage)
        Try
            Dim formInfo As Form = Management.Form.GetInfo(formId)
            ' A form id that resolves to Nothing or to an Id of 0 counts as unconfigured and goes
            ' to the catch block below.
            If (formInfo Is Nothing OrElse formInfo.Id = 0) Then Throw New Exception(String.Format("Cannot fetch form configuration information for {0}.", formId))
            Dim allFieldsInfo As IEnumerable(Of DataField) = Management.DataFields.List(formId)
            If (allFieldsInfo Is Nothing OrElse allFieldsInfo.Count = 0) Then Throw New Exception(String.Format("Cannot fetch fields configuration for {0}.", formInfo.Title))

            ' Three outcomes: no table gives one Info message; an empty, non-external table gives
            ' a Warning that it will be replaced; otherwise a Warning plus a per-column comparison
            ' that may add Error messages.
            If Not TableExists(formInfo.TableName) Then
                ' nuova tabella
                returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Info, .Message = String.Format(Management.MngGlossary.GetText("newtable"), formInfo.TableName)})
            ElseIf TableOverride(formId, formInfo.TableName) Then
                returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Warning, .Message = String.Format(Management.MngGlossary.GetText("tableoverride"), formInfo.TableName)})
            Else
                returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Warning, .Message = String.Format(Management.MngGlossary.GetText("tableexists"), formInfo.TableName)})
                AppendDBChanges(formInfo.TableName, allFieldsInfo, returnValue)
            End If

            Return returnValue
        Catch ex As Exception
            ' The full exception is logged as a critical event, while the caller only gets the
            ' generic "errdbprepare" glossary text.
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "Alvitix.Engine.DataBaseCreation", ex.ToString, DrataVia.Monitoring.EventCodes.CriticalAlvitixError)
            returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Error, .Message = Management.MngGlossary.GetText("errdbprepare")})
            Return returnValue
        End Try
    End Function

    ''' <summary>
    ''' Appends messages to the caller's list; column names are matched case-insensitively through
    ''' ToLower throughout.
    ''' </summary>
    Private Sub AppendDBChanges(ByVal tableName As String, ByVal fieldsInfo As IEnumerable(Of DataField), ByRef returnValue As List(Of ConfigurationResultMessage))
        Dim schemaInfo = DrataVia.DataAccess.DAContext.GetSchemaInfo(Constants.AlvitixDBName, tableName)
        ' First pass: each NOT NULL column in the live table must match a configured field that is
        ' not marked for deletion. For example, a required column CODE with no field, or with a
        ' field flagged Delete, yields an "errmissing" error.
        For Each column As DrataVia.DataAccess.DAContext.DataField In (From f In schemaInfo Where Not f.Nullable Select f)
            If Not (From f In fieldsInfo Where f.ColumnName.ToLower = column.ColumnName.ToLower AndAlso Not f.Delete Select f).Any Then
                returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Error, .Message = String.Format(Management.MngGlossary.GetText("errmissing"), column.ColumnName)})
            End If
        Next
        For Each field As Objects.DataField In fieldsInfo
            ' A field marked for deletion whose column is already gone needs no message at all.
            If field.Delete AndAlso Not (From f In schemaInfo Where f.ColumnName.ToLower = field.ColumnName.ToLower Select f).Any Then Continue For
            If Not (From f In schemaInfo Where f.ColumnName.ToLower = field.ColumnName.ToLower Select f).Any Then
                ' nuovo campo
                returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Warning, .Message = String.Format(Management.MngGlossary.GetText("addedfield"), field.ColumnName)})
                ' A new required column with no default gets an extra warning, since existing rows
                ' would have no value for it.
                If (Not field.IsNullable AndAlso String.IsNullOrWhiteSpace(field.DefaultValue)) Then
                    returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Warning, .Message = String.Format(Management.MngGlossary.GetText("addreqnodef"), field.ColumnName)})
                End If
            ElseIf (field.Delete) Then
                ' campo eliminato
                returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Warning, .Message = String.Format(Management.MngGlossary.GetText("deletedfield"), field.ColumnName)})
            Else
                ' Existing column: its database type is reduced to a field type by ConvertType, so
                ' any column type that is not integer, decimal, boolean or date is compared as
                ' CharacterField.
                Dim schemaField = (From f In schemaInfo Where f.ColumnName.ToLower = field.ColumnName.ToLower Select f).FirstOrDefault
                Dim currentType As Constants.FieldTypeValues = ConvertType(schemaField.ColumnType)
                ' controllo caratteristiche
                If Not CanConvertType(currentType, field.FieldType) Then
                    ' The enum names are shown with any namespace-qualified prefix removed from
                    ' their text.
                    returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Error, .Message = String.Format(Management.MngGlossary.GetText("typemismatch"), field.ColumnName, currentType.ToString().Replace("SELVILOR.Alvitix.Objects.Constants.FieldTypeValues.", String.Empty), field.FieldType.ToString().Replace("SELVILOR.Alvitix.Objects.Constants.FieldTypeValues.", String.Empty))})
                ElseIf (currentType <> field.FieldType) Then
                    returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Warning, .Message = String.Format(Management.MngGlossary.GetText("typechange"), field.ColumnName, currentType.ToString().Replace("SELVILOR.Alvitix.Objects.Constants.FieldTypeValues.", String.Empty), field.FieldType.ToString().Replace("SELVILOR.Alvitix.Objects.Constants.FieldTypeValues.", String.Empty))})
                End If
                ' Size is compared only when the live column is character. Example: column size 50
                ' against configured 100 gives a "sizechange" warning; column 100 against
                ' configured 50 gives an "errsize" error, which blocks CreateDatabase.
                If (currentType = FieldTypeValues.CharacterField) Then
                    If schemaField.ColumnSize < field.FieldSize Then
                        returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Warning, .Message = String.Format(Management.MngGlossary.GetText("sizechange"), field.ColumnName, schemaField.ColumnSize, field.FieldSize)})
                    ElseIf schemaField.ColumnSize > field.FieldSize Then
                        returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Error, .Message = String.Format(Management.MngGlossary.GetText("errsize"), field.ColumnName, schemaField.ColumnSize, field.FieldSize)})
                    End If
                End If
                ' Going from nullable to required is only a warning here; GetAlterScript keeps
                ' such a column nullable when it alters it.
                If schemaField.Nullable AndAlso Not field.IsNullable Then
                    returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Warning, .Message = String.Format(Management.MngGlossary.GetText("errrequired"), field.ColumnName)})
                ElseIf Not schemaField.Nullable AndAlso field.IsNullable Then
                    returnValue.Add(New ConfigurationResultMessage With {.Type = MessageType.Warning, .Message = String.Format(Management.MngGlossary.GetText("reqchange"), field.ColumnName)})
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Decides whether existing data of oldType may be retyped to newType. Same type and any target
    ''' of CharacterField are always allowed. Character and Decimal sources allow nothing else;
    ''' Boolean cannot become DateTime; DateTime cannot become Boolean, Decimal or Integer; Integer
    ''' cannot become Boolean or DateTime. Every other pair falls through to True; for example,
    ''' Integer to Decimal is allowed, but Decimal to Integer is not.
    ''' </summary>
    Private Function CanConvertType(ByVal oldType As Constants.FieldTypeValues, ByVal newType As Constants.FieldTypeValues) As Boolean
        If oldType = newType Then Return True
        If newType = FieldTypeValues.CharacterField Then Return True

        Select Case oldType
            Case Constants.FieldTypeValues.CharacterField
                Return False
            Case Constants.FieldTypeValues.BooleanField
                If newType = FieldTypeValues.DateTimeField Then Return False
            Case Constants.FieldTypeValues.DateTimeField
                If newType = FieldTypeValues.BooleanField OrElse newType = FieldTypeValues.DecimalField OrElse newType = FieldTypeValues.IntegerField Then Return False
            Case Constants.FieldTypeValues.DecimalField
                Return False
            Case Constants.FieldTypeValues.IntegerField
                If newType = FieldTypeValues.BooleanField OrElse newType = FieldTypeValues.DateTimeField Then Return False
            Case Else
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Maps a CLR column type from the schema to a field type: Short, Integer and Long become
    ''' IntegerField; Double and Decimal become DecimalField; Boolean becomes BooleanField; Date and
    ''' the library DateTime become DateTimeField; anything else, such as String or Single, becomes
    ''' CharacterField.
    ''' </summary>
    Private Function ConvertType(ByVal oldType As Type) As Constants.FieldTypeValues
        Select Case oldType
            Case GetType(Integer), GetType(Short), GetType(Long)
                Return FieldTypeValues.IntegerField
            Case GetType(Double), GetType(Decimal)
                Return FieldTypeValues.DecimalField
            Case GetType(Boolean)
                Return FieldTypeValues.BooleanField
            Case GetType(Date), GetType(DrataVia.Library.DateTime)
                Return FieldTypeValues.DateTimeField
            Case Else
                Return FieldTypeValues.CharacterField
        End Select
    End Function

    ''' <summary>
    ''' The form is validated through PrepareCreation, which reads the stored field list by form id,
    ''' while the script itself is built from the data fields derived from allFieldsInfo.
    ''' </summary>
    Public Sub CreateDatabase(ByVal configInfo As Form, ByVal allFieldsInfo As IEnumerable(Of FormField))
        Dim fieldsInfo As IEnumerable(Of DataField) = Management.DataFields.GetDataFields(allFieldsInfo)
        ' check configurazione
        Dim messages As IEnumerable(Of ConfigurationResultMessage) = PrepareCreation(configInfo.Id)
        If (messages.Where(Function(p) p.Type = MessageType.Error).Any) Then Throw New Exception(String.Format("There are errors in form configuration. The form {0} cannot be created!", configInfo.Title))

        ' creazione script creazione base dati
        Dim script As String
        ' The alter path is taken for external tables and for tables that hold data; only an
        ' empty, non-external table, or one that TableOverride reports as empty, is rebuilt from
        ' scratch.
        If (configInfo.ExistingTable OrElse Not TableOverride(configInfo.Id, configInfo.TableName)) Then
            script = GetAlterScript(configInfo, fieldsInfo)
        Else
            script = GetCreateScript(configInfo, fieldsInfo)
            ' TableOverride is queried again here; GetDeleteScript returns an empty string when
            ' the table is missing, so a DROP is prepended only for a table that actually exists.
            If TableOverride(configInfo.Id, configInfo.TableName) AndAlso Not configInfo.ExistingTable Then
                ' se è la prima volta che lo script viene eseguito e la tabella esiste, la elimino
                script = GetDeleteScript(configInfo, fieldsInfo) + script
            End If
        End If
        ' An empty script, for example an alter with no differences, ends the call without opening
        ' a session.
        If String.IsNullOrWhiteSpace(script) Then
            DrataVia.Library.Trace.Write("Alvitix.DBScript", "NOTHING TO DO!")
            Return
        End If
        DrataVia.Library.Trace.Write("Alvitix.DBScript", script)
        DrataVia.Library.Trace.Write("Alvitix.DBScript", "Script execution start.")

        ' Splits on lines holding only GO or a slash, in any case. Because the pattern has a
        ' capturing group, Regex.Split also returns the captured separators as array items, which
        ' the check below discards.
        Dim sqlScripts() As String = Regex.Split(script, "(?im)^\s*(GO|/)\s*$")

        Dim scriptSessionid As String = Nothing
        Try
            ' All pieces run in one session and transaction, so a failing statement rolls back the
            ' ones before it, as far as the database allows for schema statements.
            scriptSessionid = DrataVia.DataAccess.DAContext.ControlTransaction.StartSession(Constants.AlvitixDBName)
            DrataVia.DataAccess.DAContext.ControlTransaction.BeginTransaction(scriptSessionid)
            For Each sqlScript As String In sqlScripts
                If Not String.IsNullOrWhiteSpace(sqlScript) AndAlso Not Regex.IsMatch(sqlScript, "(?im)^\s*(GO|/)\s*$") Then
                    Dim command As New DrataVia.DataAccess.Controls.DACommand
                    command.CommandText = sqlScript
                    command.CommandType = CommandType.Text
                    DrataVia.DataAccess.DAContext.ExecuteNonQuery(Constants.AlvitixDBName, command, scriptSessionid)
                End If
            Next
            DrataVia.DataAccess.DAContext.ControlTransaction.CommitTransaction(scriptSessionid)
        Catch ex As Exception
            ' After a rollback the error is logged as a warning event and rethrown to the caller;
            ' the Finally block still destroys the session whenever one was started.
            DrataVia.DataAccess.DAContext.ControlTransaction.RollbackTransaction(scriptSessionid)
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Warning, "Alvitix.DatabaseCreation.CreateDatabase", ex.ToString, DrataVia.Monitoring.EventCodes.GeneralAlvitixWarning)
            Throw
        Finally
            If Not String.IsNullOrWhiteSpace(scriptSessionid) Then DrataVia.DataAccess.DAContext.ControlTransaction.DestroySession(scriptSessionid)
        End Try
        DrataVia.Library.Trace.Write("Alvitix.DBScript", "Script execution end.")
    End Sub

    ''' <summary>
    ''' Builds CREATE TABLE from the templates: the primary-key column, named by
    ''' Defaults.GetPKFieldName for the form's format, uses the "addprimarykey" template, and every
    ''' other non-deleted field uses GetColumnDescription. Each column line ends with a comma
    ''' because "createconstraint" follows as the last item. Default constraints are collected
    ''' separately and appended after the create statement, each followed by "execgo", so they run
    ''' only once the table exists.
    ''' </summary>
    Public Function GetCreateScript(ByVal configInfo As Form, ByVal fieldsInfo As IEnumerable(Of DataField)) As String
        Dim resources = GetResourceManager()
        Dim scriptCreate As New StringBuilder
        scriptCreate.AppendFormat(resources.GetString("createstart"), configInfo.TableName.ToUpper)
        scriptCreate.AppendLine()
        Dim defaultscript As String
        Dim scriptDefault As New StringBuilder
        Dim primaryKeyName As String = Defaults.GetPKFieldName(configInfo.CompatibleFormat)
        For Each field In fieldsInfo
            If field.Delete Then Continue For
            If field.ColumnName.Equals(primaryKeyName, StringComparison.OrdinalIgnoreCase) Then
                scriptCreate.AppendFormat(resources.GetString("addprimarykey"), field.ColumnName.ToUpper)
            Else
                scriptCreate.Append(GetColumnDescription(field))
            End If
            scriptCreate.AppendLine(",")
            ' default value
            defaultscript = GetAddDefault(configInfo.TableName, field)
            If Not String.IsNullOrWhiteSpace(defaultscript) Then
                scriptDefault.AppendLine(defaultscript)
                scriptDefault.AppendLine(resources.GetString("execgo"))
            End If
        Next
        scriptCreate.AppendFormat(resources.GetString("createconstraint"), configInfo.TableName.ToUpper, primaryKeyName.ToUpper)
        scriptCreate.AppendLine()
        scriptCreate.AppendLine(resources.GetString("createend"))
        scriptCreate.AppendLine(resources.GetString("execgo"))
        IsOracle()
        ' The return value of IsOracle is not used here; the dialect actually comes from the
        ' cached resource manager.
        Return scriptCreate.ToString & scriptDefault.ToString
    End Function

    ''' <summary>
    ''' Compares each configured field with the live columns (matched case-insensitively) and
    ''' returns three groups in a fixed order: default-constraint drops first, then column drops,
    ''' adds and alters, then default-constraint additions.
    ''' </summary>
    Public Function GetAlterScript(ByVal configInfo As Form, ByVal fieldsInfo As IEnumerable(Of DataField)) As String
        Dim resources = GetResourceManager()
        Dim returnValueAlter As New StringBuilder
        Dim returnValueDrop As New StringBuilder
        Dim returnValueAdd As New StringBuilder
        Dim defaultscript As String
        Dim schemaInfo = DrataVia.DataAccess.DAContext.GetSchemaInfo(Constants.AlvitixDBName, configInfo.TableName)
        For Each field In fieldsInfo
            Dim schemaField = (From f In schemaInfo Where f.ColumnName.ToUpper = field.ColumnName.ToUpper Select f).FirstOrDefault
            If field.Delete Then
                ' A field marked for deletion whose column is not in the table (ColumnName blank)
                ' is skipped.
                If String.IsNullOrWhiteSpace(schemaField.ColumnName) Then
                    ' colonna già assente nella tabella originale: non bisogna fare nulla
                    Continue For
                ElseIf IsColumnEmpty(configInfo.TableName, field.ColumnName) Then
                    ' colonna presente nella tabella originale che va eliminata perché è vuota
                    defaultscript = GetDropDefault(configInfo.TableName, field)
                    If Not String.IsNullOrWhiteSpace(defaultscript) Then
                        returnValueDrop.AppendLine(defaultscript)
                        returnValueDrop.AppendLine(resources.GetString("execgo"))
                    End If
                    returnValueAlter.AppendFormat(resources.GetString("alterdrop"), configInfo.TableName.ToUpper, field.ColumnName.ToUpper)
                    returnValueAlter.AppendLine()
                    returnValueAlter.AppendLine(resources.GetString("execgo"))
                    Continue For
                End If
            End If
            ' A column missing from the table is added with its full description, and its default,
            ' if valid, goes into the final group.
            If Not (From f In schemaInfo Where f.ColumnName.ToLower = field.ColumnName.ToLower Select f).Any Then
                ' aggiunta
                returnValueAlter.AppendFormat(resources.GetString("alteradd"), configInfo.TableName.ToUpper)
                returnValueAlter.AppendLine()
                returnValueAlter.AppendLine(GetColumnDescription(field))
                returnValueAlter.AppendLine(resources.GetString("execgo"))
                ' default value
                defaultscript = GetAddDefault(configInfo.TableName, field)
                If Not String.IsNullOrWhiteSpace(defaultscript) Then
                    returnValueAdd.AppendLine(defaultscript)
                    returnValueAdd.AppendLine(resources.GetString("execgo"))
                End If
            Else
                ' elimino e ricreo il vincolo di default
                defaultscript = GetDropDefault(configInfo.TableName, field)
                If Not String.IsNullOrWhiteSpace(defaultscript) Then
                    returnValueDrop.AppendLine(defaultscript)
                    returnValueDrop.AppendLine(resources.GetString("execgo"))
                End If
                defaultscript = GetAddDefault(configInfo.TableName, field)
                If Not String.IsNullOrWhiteSpace(defaultscript) Then
                    returnValueAdd.AppendLine(defaultscript)
                    returnValueAdd.AppendLine(resources.GetString("execgo"))
                End If

                ' modifica
                Dim currentType As Constants.FieldTypeValues = ConvertType(schemaField.ColumnType)
                ' An ALTER COLUMN is emitted only when the type or the nullability differs, or
                ' when a character column's size differs. For example, VARCHAR(50) against a
                ' configured size of 60 triggers it, while a size difference on an integer column
                ' does not.
                If currentType <> field.FieldType OrElse schemaField.Nullable <> field.IsNullable OrElse (currentType = FieldTypeValues.CharacterField AndAlso schemaField.ColumnSize <> field.FieldSize) Then
                    ' primo PATCH, l'associazione in diversi moduli di difine un campo come obbligatorio non viene sempre rispettata e quindi 
                    ' questa query fallisce. IsNullable a true vuol dire sempre che può non essere definita
                    If schemaField.Nullable AndAlso Not field.IsNullable Then field.IsNullable = True

                    returnValueAlter.AppendFormat(resources.GetString("altercolumn"), configInfo.TableName.ToUpper)
                    returnValueAlter.AppendLine()
                    returnValueAlter.AppendLine(GetColumnDescription(field))
                    returnValueAlter.AppendLine(resources.GetString("execgo"))
                End If
            End If
        Next
        Return returnValueDrop.ToString + returnValueAlter.ToString + returnValueAdd.ToString()
    End Function

    Public Function GetDeleteScript(ByVal configInfo As Form, ByVal fieldsInfo As IEnumerable(Of DataField)) As String
        ' This check is on the default connection, so it returns an empty string for a missing
        ' table and CreateDatabase can always prepend the result.
        If Not DrataVia.DataAccess.DAContext.TableExists(Constants.AlvitixDBName, configInfo.TableName) Then Return String.Empty
        Dim resources = GetResourceManager()
        Dim returnValue As New StringBuilder
        returnValue.AppendFormat(resources.GetString("dropscript"), configInfo.TableName.ToUpper)
        returnValue.AppendLine()
        returnValue.AppendLine(resources.GetString("execgo"))
        Return returnValue.ToString
    End Function

    ''' <summary>
    ''' Produces "NAME TYPE NULLABILITY" with the column name in upper case. Decimal fields are
    ''' capped at precision 30 with a scale of 6, and the cap is written back into
    ''' fieldInfo.FieldSize. Character fields above 4000 use the "addtext" template; for example,
    ''' 5000 gives addtext and 4000 gives addvarchar.
    ''' </summary>
    Private Function GetColumnDescription(ByVal fieldInfo As DataField) As String
        Dim returnValue As New StringBuilder
        Dim resources = GetResourceManager()
        returnValue.Append(fieldInfo.ColumnName.ToUpper)

        returnValue.Append(" ")
        Select Case fieldInfo.FieldType
            Case FieldTypeValues.BooleanField
                returnValue.Append(resources.GetString("addboolean"))
            Case FieldTypeValues.DateTimeField
                returnValue.Append(resources.GetString("adddate"))
            Case FieldTypeValues.DecimalField
                fieldInfo.FieldSize = Math.Min(fieldInfo.FieldSize, 30)
                returnValue.AppendFormat(resources.GetString("adddecimal"), fieldInfo.FieldSize, 6)
            Case FieldTypeValues.IntegerField
                returnValue.Append(resources.GetString("addint"))
            Case Else
                If fieldInfo.FieldSize > 4000 Then
                    returnValue.AppendFormat(resources.GetString("addtext"), fieldInfo.FieldSize)
                Else
                    returnValue.AppendFormat(resources.GetString("addvarchar"), fieldInfo.FieldSize)
                End If
        End Select
        returnValue.Append(" ")
        If fieldInfo.IsNullable Then
            returnValue.Append(resources.GetString("addnull"))
        Else
            returnValue.Append(resources.GetString("addnotnull"))
        End If

        Return returnValue.ToString
    End Function

    ''' <summary>
    ''' Returns Nothing when GetDefault yields nothing or a value starting with "%". Otherwise it
    ''' wraps the "dropdefault" statement between the "tagbegin" and "tagend" templates, with
    ''' "existconstraint" filled with an empty first argument where GetAddDefault passes "NOT".
    ''' </summary>
    Private Function GetDropDefault(ByVal tableName As String, ByVal fieldInfo As DataField) As String
        Dim defaultValue As String = GetDefault(fieldInfo.DefaultValue, fieldInfo.FieldType)
        If String.IsNullOrWhiteSpace(defaultValue) OrElse defaultValue.StartsWith("%") Then Return Nothing
        Dim returnValue As New StringBuilder
        Dim resources = GetResourceManager()
        returnValue.AppendFormat(resources.GetString("existconstraint"), String.Empty, tableName, fieldInfo.ColumnName)
        returnValue.AppendLine()
        returnValue.AppendLine(resources.GetString("tagbegin"))
        returnValue.AppendFormat(resources.GetString("dropdefault"), tableName, fieldInfo.ColumnName, defaultValue)
        returnValue.AppendLine()
        returnValue.AppendLine(resources.GetString("tagend"))
        Return returnValue.ToString
    End Function

    ''' <summary>
    ''' Adds a type check on top of GetDefault: booleans accept only 0, 1, true or false in any
    ''' case, dates must pass IsDate, and numbers must pass IsNumeric. For example, a boolean
    ''' default of "yes" produces no constraint at all, with no message.
    ''' </summary>
    Private Function GetAddDefault(ByVal tableName As String, ByVal fieldInfo As DataField) As String
        Dim defaultValue As String = GetDefault(fieldInfo.DefaultValue, fieldInfo.FieldType)
        If String.IsNullOrWhiteSpace(defaultValue) OrElse defaultValue.StartsWith("%") Then Return Nothing

        ' campo booleano
        Select Case fieldInfo.FieldType
            Case FieldTypeValues.BooleanField
                If defaultValue <> "0" AndAlso defaultValue <> "1" AndAlso defaultValue.ToLower <> "true" AndAlso defaultValue.ToLower <> "false" Then
                    Return Nothing
                End If
            Case FieldTypeValues.DateTimeField
                If Not IsDate(defaultValue) Then Return Nothing
            Case FieldTypeValues.IntegerField, FieldTypeValues.DecimalField
                If Not IsNumeric(defaultValue) Then Return Nothing
            Case Else
        End Select

        Dim returnValue As New StringBuilder
        Dim resources = GetResourceManager()
        returnValue.AppendFormat(resources.GetString("existconstraint"), "NOT", tableName, fieldInfo.ColumnName)
        returnValue.AppendLine()
        returnValue.AppendLine(resources.GetString("tagbegin"))
        ' Date defaults use their own template, "adddefaultdate", instead of the generic
        ' "adddefault" one.
        If fieldInfo.FieldType = FieldTypeValues.DateTimeField Then
            returnValue.AppendFormat(resources.GetString("adddefaultdate"), tableName, fieldInfo.ColumnName, defaultValue)
        Else
            returnValue.AppendFormat(resources.GetString("adddefault"), tableName, fieldInfo.ColumnName, defaultValue)
        End If
        returnValue.AppendLine()
        returnValue.AppendLine(resources.GetString("tagend"))
        Return returnValue.ToString
    End Function

    ''' <summary>
    ''' Chooses the Oracle or SQL Server template set embedded in this assembly, based on the
    ''' provider of the default connection, and caches it in _resourceManager.
    ''' </summary>
    Private Function GetResourceManager() As Resources.ResourceManager
        If _resourceManager Is Nothing Then
            Dim baseDirectory As String = System.IO.Path.GetDirectoryName(New Uri(GetType(DatabaseCreation).Assembly.EscapedCodeBase).LocalPath)
            If IsOracle() Then
                _resourceManager = New Resources.ResourceManager("SELVILOR.Alvitix.Engine.Scripts.Oracle", GetType(DatabaseCreation).Assembly)
            Else
                _resourceManager = New Resources.ResourceManager("SELVILOR.Alvitix.Engine.Scripts.SQLServer", GetType(DatabaseCreation).Assembly)
            End If
        End If
        Return _resourceManager
    End Function

    Private Function IsOracle() As Boolean
        ' Only the two Oracle providers, ODP and OLEDB, count as Oracle; every other provider type
        ' uses the SQL Server templates.
        Dim providerType As DrataVia.Providers.ConnectionStringProvider.ProviderTypes = New DrataVia.ConnectionString.Connection(Constants.AlvitixDBName).ProviderType
        If providerType = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.OracleODP OrElse providerType = DrataVia.Providers.ConnectionStringProvider.ProviderTypes.OracleOLEDB Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Turns a configured default into SQL literal text, or Nothing. Any value containing "%%" is
    ''' special: "%%DATE%%" in any case maps to the "addgetdate" template and every other such value
    ''' gives Nothing. Character values are quoted with single quotes doubled, so O'Hara becomes
    ''' 'O''Hara'. Date, numeric and boolean values pass through unchanged unless they start with
    ''' "%".
    ''' </summary>
    Private Function GetDefault(ByVal definedValue As String, ByVal definedType As Constants.FieldTypeValues) As String
        If (String.IsNullOrWhiteSpace(definedValue)) Then Return Nothing
        Dim resources = GetResourceManager()

        ' gestione valori speciali
        If definedValue.Contains("%%") Then
            ' campo speciale
            If definedValue.Equals("%%DATE%%", StringComparison.OrdinalIgnoreCase) Then
                Return resources.GetString("addgetdate")
            Else
                Return Nothing
            End If
        End If

        ' gestione tipo di dato
        Select Case definedType
            Case FieldTypeValues.CharacterField
                Return String.Format("'{0}'", definedValue.Replace("'", "''"))
            Case FieldTypeValues.DateTimeField
                If definedValue.StartsWith("%") Then
                    Return Nothing
                Else
                    Return definedValue
                End If
            Case FieldTypeValues.IntegerField, FieldTypeValues.DecimalField, FieldTypeValues.BooleanField
                If definedValue.StartsWith("%") Then
                    Return Nothing
                Else
                    Return definedValue
                End If
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Counts the column's non-empty values through the "emptycolumn" template. A DBNull or 0
    ''' result means empty; for example, a result of 3 means not empty. Any exception also returns
    ''' False, so on a failed check the column is kept rather than dropped.
    ''' </summary>
    Private Function IsColumnEmpty(ByVal tableName As String, ByVal columnName As String) As Boolean
        Try
            Dim resources = GetResourceManager()
            Dim command As New DrataVia.DataAccess.Controls.DACommand
            command.CommandText = String.Format(resources.GetString("emptycolumn"), tableName, columnName)
            command.CommandType = Data.CommandType.Text
            Dim result As Object = DrataVia.DataAccess.DAContext.ExecuteScalar(Constants.AlvitixDBName, command, String.Empty)
            If IsDBNull(result) OrElse CInt(result) = 0 Then Return True Else Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
