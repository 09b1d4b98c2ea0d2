' Validates a form's alias and fields against the database, then creates or alters the matching
' SQL table. GetDataBaseActions is a dry run: it compares the configured fields from
' ConfigurationManager with the columns FormItems reports, and it only returns CompilerReturn
' messages, including Confirm messages for columns that would be dropped. DBPublish does the
' actual work, sending a new table to CreateTable and an existing one to AlterTable; both build
' their T-SQL through GetFieldScript. GetDBFormattedType and GetDBType map database and
' configuration type names onto one shared set of names so the two can be compared. GetDBSize
' sizes text columns for sensitive fields from the length of their encrypted form.
Imports System.Text
Imports DrataVia.Monitoring
Imports Lorvavex.Forms.Engine.Configuration
Imports Lorvavex.Forms.Management
Imports Lorvavex.Forms.Objects
Imports Lorvavex.Forms.Structs
Imports DrataVia
Imports SELVILOR.License
Imports SELVILOR.License.Objects
Imports SELVILOR.License.Constantes

Namespace FormsCompiler
    Public Module DatabaseTools

        ''' <summary>
        ''' Returns True when the alias must not be used as a table or column name. An empty or
        ''' whitespace alias counts as protected, and the check trims and ignores case, so " select
        ''' " is rejected. The list holds SQL keywords and the column names that this module or its
        ''' callers reserve.
        ''' </summary>
        Public Function IsProtectedName(ByVal newAlias As String) As Boolean

            If String.IsNullOrWhiteSpace(newAlias) Then Return True

            Dim protectList As New List(Of String) From {"CREATE", "TABLE", "SELECT", "FROM", "INNER", "LEFT", "RIGHT", "JOIN", "ON", "WHERE", "UNION", "GROUP", "HAVING", "COUNT", "ORDER", "BY", "ASC", "DESC",
                "INSERT", "INTO", "VALUES", "UPDATE", "SET", "DELETE", "PROCEDURE", "VIEW", "CONSTRAINT", "INDEX", "CODIGOAUTOMATICO", "GUID", "USERID", "PARENTGUID", "ID", "CODIGOUSUARIO", "ZWF_ITID"}


            Return protectList.Contains(newAlias.ToUpper().Trim)

        End Function


        ''' <summary>
        ''' Builds the preview of what DBPublish would do and changes nothing. It returns Error
        ''' messages that should block publishing, Message and Warning notes, and Confirm entries
        ''' for columns that would be dropped. It must be given the same formConfig that DBPublish
        ''' will receive.
        ''' </summary>
        Friend Function GetDataBaseActions(ByVal formConfig As FormularioConfig) As CompilerReturn

            Dim ret As New CompilerReturn

            If String.IsNullOrWhiteSpace(formConfig.Apelido) Then
                ret.AddMessage(MngGlossary.GetText("erralias"), CompilerReturn.CompileMessage.MessageType.Error)
                Return ret
            End If

            ' Trims the alias in place on the caller's object, so later calls and DBPublish see
            ' the trimmed name.
            formConfig.Apelido = formConfig.Apelido.Trim

            ' An alias is accepted only when it is not protected, is 3 to 95 characters long, and
            ' the text after its first character is not numeric. For example, "T123" is rejected
            ' because "123" is numeric, while "Clientes" passes.
            If Not IsProtectedName(formConfig.Apelido) AndAlso
                formConfig.Apelido.Trim.Length >= 3 AndAlso
                Not IsNumeric(formConfig.Apelido.Substring(1)) AndAlso
                formConfig.Apelido.Trim.Length <= 95 Then

                Dim tableExists As Boolean = False
                Dim tableChanged As Boolean = False

                If FormItems.ExisteTabela(formConfig.Apelido) Then
                    ret.AddMessage(String.Format(MngGlossary.GetText("tbvalidation"), formConfig.Apelido), CompilerReturn.CompileMessage.MessageType.Message)
                    tableExists = True
                Else
                    ' A non-table database object with the same name blocks table creation, so the
                    ' method stops here and checks no fields.
                    If FormItems.ExisteDBObject(formConfig.Apelido) Then
                        ret.AddMessage(String.Format(MngGlossary.GetText("erraliasinuse"), formConfig.Apelido), CompilerReturn.CompileMessage.MessageType.Message)
                        Return ret
                    Else
                        ret.AddMessage(String.Format(MngGlossary.GetText("tbcreation"), formConfig.Apelido), CompilerReturn.CompileMessage.MessageType.Message)
                    End If
                End If

                Dim dbColumns As IEnumerable(Of FormFieldInfo) = Nothing
                If tableExists Then
                    dbColumns = FormItems.ListCampos(formConfig.Apelido)
                End If
                ' For a new table, dbColumns stays an empty list, so every configured field below
                ' is reported as a column to create.
                If dbColumns Is Nothing Then dbColumns = New List(Of FormFieldInfo)

                Dim webColumns As IEnumerable(Of ControlConfig) = ConfigurationManager.GetFieldsConfiguration(formConfig, True)

                ' Compares each configured field with the database column of the same name,
                ' ignoring case. A field that is new to an existing table marks the table as
                ' changed.
                For Each adt As ControlConfig In webColumns
                    Dim dbCol As FormFieldInfo = (From e In dbColumns Where e.FieldName.Equals(adt.Apelido, StringComparison.InvariantCultureIgnoreCase) Select e).FirstOrDefault

                    If dbCol Is Nothing Then
                        ret.AddMessage(String.Format(MngGlossary.GetText("colcreation"), adt.Apelido), CompilerReturn.CompileMessage.MessageType.Message)
                        If tableExists Then tableChanged = True
                    Else
                        ' A type mismatch is reported as an Error and is never changed
                        ' automatically; AlterTable also leaves column types untouched.
                        If Not GetDBFormattedType(dbCol.FieldType).Equals(GetDBType(adt.DBType, adt.Sensivel)) Then
                            ret.AddMessage(String.Format(MngGlossary.GetText("errcoldef"), adt.Apelido, adt.DBType, dbCol.FieldType), CompilerReturn.CompileMessage.MessageType.Error)
                        Else
                            If GetDBFormattedType(dbCol.FieldType).Equals("nVarChar") Then
                                ' A text column that is longer than required only triggers a
                                ' warning, because columns are widened but never shrunk. For
                                ' example, a database size of 200 against a required 100 gives
                                ' warcolsize, and 50 against 100 gives updcolsize.
                                If dbCol.FieldSize > GetDBSize(adt.DBType, adt.DBMaxLenght, adt.Sensivel) Then
                                    ret.AddMessage(String.Format(MngGlossary.GetText("warcolsize"), adt.Apelido, GetDBSize(adt.DBType, adt.DBMaxLenght, adt.Sensivel)), CompilerReturn.CompileMessage.MessageType.Warning)
                                ElseIf dbCol.FieldSize < GetDBSize(adt.DBType, adt.DBMaxLenght, adt.Sensivel) Then
                                    If tableExists Then
                                        ret.AddMessage(String.Format(MngGlossary.GetText("updcolsize"), adt.Apelido), CompilerReturn.CompileMessage.MessageType.Message)
                                        tableChanged = True
                                    End If
                                End If
                            Else
                                ' Only a column whose reported type is exactly decimal reaches the
                                ' precision comparison. A missing Precisao property counts as 2.
                                If GetDBType(dbCol.FieldType, False).Equals("Decimal") Then
                                    If dbCol.Precision <> adt.GetPropertyValue(Of Integer)("Precisao", 2) Then
                                        ret.AddMessage(String.Format(MngGlossary.GetText("updcolprec"), adt.Apelido), CompilerReturn.CompileMessage.MessageType.Message)
                                        tableChanged = True
                                    End If
                                End If

                            End If

                        End If
                    End If

                Next

                Dim licInfo As SELVILOR.License.Objects.License = SELVILOR.License.Manager.GetLicenseInfo
                Dim dbAlterAllowed As Boolean
                ' Dropping columns is offered only when the AllowDBAlter setting is on or the
                ' license is not a trial. Otherwise, columns missing from the configuration only
                ' produce a warning.
                If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Forms.AllowDBAlter", False) OrElse licInfo.LicenseType <> LicenseTypes.LICENSE_TYPE_TRIAL Then
                    dbAlterAllowed = True
                End If

                ' This second pass looks for database columns that no configured field matches.
                ' These are the candidates the caller may later pass to DBPublish as deleteFields.
                For Each dbC In dbColumns
                    Dim webC As ControlConfig = (From f In webColumns Where f.Apelido.Equals(dbC.FieldName, StringComparison.InvariantCultureIgnoreCase) Select f).FirstOrDefault

                    If webC Is Nothing Then
                        If Not dbAlterAllowed Then

                            ret.AddMessage(String.Format(MngGlossary.GetText("errconfigmissing"), dbC.FieldName), CompilerReturn.CompileMessage.MessageType.Warning)
                        Else
                            ret.AddMessage(String.Format(MngGlossary.GetText("confirmcoldrop"), dbC.FieldName), CompilerReturn.CompileMessage.MessageType.Confirm)

                            If tableExists Then tableChanged = True
                        End If
                    End If
                Next

                ' When nothing changed, the Success note is added only for an existing table; a
                ' new table already has its tbcreation message.
                If tableChanged Then
                    ret.AddMessage(String.Format(MngGlossary.GetText("msgupdtable"), formConfig.Apelido), CompilerReturn.CompileMessage.MessageType.Warning)
                Else
                    If tableExists Then ret.AddMessage(MngGlossary.GetText("msgnotbupd"), CompilerReturn.CompileMessage.MessageType.Success)
                End If

            Else
                ret.AddMessage(String.Format(MngGlossary.GetText("erraliassql"), formConfig.Apelido), CompilerReturn.CompileMessage.MessageType.Error)
            End If

            Return ret

        End Function

        ''' <summary>
        ''' Maps a type name reported by the database onto the shared names. For example, "bigint"
        ''' and "bit" become "Int", "float" becomes "Decimal", and any unknown type, such as
        ''' "uniqueidentifier", becomes "nVarChar". Call ToLower before matching, and expect an
        ''' exception if the type name is Nothing.
        ''' </summary>
        Private Function GetDBFormattedType(ByVal dbType As String) As String
            Select Case dbType.ToLower
                Case "datetime", "date", "time", "datetimeoffset"
                    Return "DateTime"
                Case "int", "smallint", "long", "bit", "bigint"
                    Return "Int"
                Case "decimal", "float"
                    Return "Decimal"
                Case Else
                    Return "nVarChar"
            End Select
        End Function
        ''' <summary>
        ''' Maps a configured field type onto the same shared names so the result can be compared
        ''' with GetDBFormattedType. A sensitive field is always "nVarChar", whatever its configured
        ''' type.
        ''' </summary>
        Friend Function GetDBType(ByVal fieldType As String, ByVal sensibleData As Boolean) As String

            If sensibleData Then Return "nVarChar"

            Select Case fieldType.ToLower
                Case "datetime", "datetimefull"
                    Return "DateTime"
                Case "int"
                    Return "Int"
                Case "decimal"
                    Return "Decimal"
                Case Else
                    Return "nVarChar"
            End Select

        End Function

        ''' <summary>
        ''' Returns the column length to use. A non-sensitive field keeps definedSize. For a
        ''' sensitive field, the method builds the widest sample value of the field's type, encrypts
        ''' it, and adds 10 characters of margin to the encrypted length.
        ''' </summary>
        Friend Function GetDBSize(ByVal fieldType As String, definedSize As Integer, ByVal sensibleData As Boolean) As Integer

            If sensibleData = False Then Return definedSize

            Dim minValue As String

            Select Case fieldType.ToLower
                Case "datetime"
                    minValue = "99/99/9999"
                Case "datetimefull"
                    minValue = "99/99/9999 99:99:9999"
                Case "int"
                    minValue = Integer.MinValue.ToString
                Case "decimal"
                    minValue = Double.MinValue.ToString
                Case Else
                    ' For text, the sample is random words of at least definedSize characters.
                    ' This means the result can differ slightly from call to call.
                    minValue = LoremIpsum(definedSize)
            End Select

            Return DrataVia.Library.Encryption.Encrypt(minValue, True).Length + 10

        End Function
        ''' <summary>
        ''' Produces random lorem-ipsum text with at least size characters. It appends whole words
        ''' and checks the length only after each word, so the text can run past size by part of a
        ''' word. For example, with size 10, "lorem" (5 characters) is followed by " ipsum" for a
        ''' total of 11, and then all three loops exit. A size of 0 still yields one word.
        ''' </summary>
        Private Function LoremIpsum(ByVal size As Integer) As String

            Dim words() As String = New String() {"lorem", "ipsum", "dolor", "sit", "amet",
                    "consectetuer", "adipiscing", "elit", "sed", "diam", "nonummy", "nibh", "euismod",
                    "tincidunt", "ut", "laoreet", "dolore", "magna", "aliquam", "erat"}

            Dim generator As New Random()
            Dim randomDigit As Integer = generator.Next(100)
            Dim repeatSeq As Integer = generator.Next(50)

            Dim ipsum As New StringBuilder()

            ' The nested loops stop at the first point where the length is reached. Otherwise they
            ' cap the text at 501 lines of 101 sentences of 21 words each.
            For i As Integer = 0 To 500

                For j As Integer = 0 To 100

                    For k As Integer = 0 To 20

                        If k > 0 Then ipsum.Append(" ")

                        ipsum.Append(words(generator.Next(words.Length)))
                        If ipsum.Length >= size Then Exit For
                    Next
                    If ipsum.Length >= size Then Exit For
                    ipsum.Append(". ")
                Next

                If ipsum.Length >= size Then Exit For
                ipsum.AppendLine()
            Next

            Return ipsum.ToString

        End Function

        ''' <summary>
        ''' Applies the configuration to the database. An existing table is altered, using
        ''' deleteFields for the columns to drop, and a missing one is created; in that case
        ''' deleteFields is ignored.
        ''' </summary>
        Friend Function DBPublish(ByVal formConfig As FormularioConfig, ByVal deleteFields As IEnumerable(Of String)) As CompilerReturn

            If FormItems.ExisteTabela(formConfig.Apelido) Then
                Return AlterTable(formConfig, deleteFields)
            Else
                Return CreateTable(formConfig)
            End If

        End Function

        Private Function CreateTable(ByVal formConfig As FormularioConfig) As CompilerReturn

            Dim compReturn As New CompilerReturn

            Try

                formConfig.Apelido = formConfig.Apelido.Trim

                ' controls holds every configured field. sortedControls holds only the fields with
                ' the fixed module identifier, ordered by Order. That group is written first, and
                ' the leftover fields follow.
                Dim controls As List(Of ControlConfig) = ConfigurationManager.GetFieldsConfiguration(formConfig, True).ToList
                Dim sortedControls As List(Of ControlConfig) = (From d In controls Where d.ModuleIdentifier.Equals("C9C67ADD-F663-40D2-BE17-A3DEA83AA6A6", StringComparison.OrdinalIgnoreCase) Select d Order By d.Order).ToList

                ' The key is the first field flagged IsPrimaryKey or PK. If none is flagged, the
                ' first field named CodigoAutomatico or ID is used. If neither exists, primaryKey
                ' is Nothing, reading its Apelido throws, and the catch block reports errcreatetb.
                Dim primaryKey As ControlConfig = (From h In sortedControls Where h.GetPropertyValue(Of Boolean)("IsPrimaryKey", False) OrElse h.GetPropertyValue(Of Boolean)("PK", False) Select h).FirstOrDefault

                If primaryKey Is Nothing Then
                    primaryKey = (From h In sortedControls Where h.Apelido.Equals("CodigoAutomatico", StringComparison.InvariantCultureIgnoreCase) OrElse h.Apelido.Equals("ID", StringComparison.InvariantCultureIgnoreCase) Select h).FirstOrDefault
                End If

                sortedControls.Remove(primaryKey)

                Dim createScript As New StringBuilder
                createScript.AppendLine(String.Format("CREATE TABLE [{0}] (", EscapeIdentifier(formConfig.Apelido)))
                ' The key column is always written as an int identity starting at 1, whatever type
                ' it is configured with.
                createScript.AppendLine(String.Format("[{0}] [int] IDENTITY(1, 1) NOT NULL,", EscapeIdentifier(primaryKey.Apelido)))


                ' The key is removed from both lists so it is not written a second time as an
                ' ordinary column.
                controls.Remove(primaryKey)

                Dim c As ControlConfig
                For Each c In sortedControls
                    ' Each field written from the first group is removed from controls, so the
                    ' following loop writes only the fields that were left.
                    controls.Remove(c)
                    createScript.AppendLine(GetFieldScript(c))
                Next

                For Each c In controls.Select(Function(d) d).OrderBy(Function(d) d.Order)
                    createScript.AppendLine(GetFieldScript(c))
                Next

                ' Every field script ends with a comma, which is why the constraint line can
                ' follow the last field directly.
                createScript.AppendLine(String.Format("CONSTRAINT [PK_{0}] PRIMARY KEY  CLUSTERED ([{1}])", EscapeIdentifier(formConfig.Apelido), EscapeIdentifier(primaryKey.Apelido)))
                createScript.AppendLine(")")

                If Not FormItems.ExecutaScript(createScript.ToString) Then
                    compReturn.AddMessage(MngGlossary.GetText("errcreatetb"), CompilerReturn.CompileMessage.MessageType.Error)
                Else
                    compReturn.AddMessage(MngGlossary.GetText("msgsuccesstb"), CompilerReturn.CompileMessage.MessageType.Success)
                End If

            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Forms.CreateTable", ex.ToString, 111000)
                compReturn.AddMessage(MngGlossary.GetText("errcreatetb"), CompilerReturn.CompileMessage.MessageType.Error)
            End Try

            Return compReturn

        End Function

        ''' <summary>
        ''' Doubles closing brackets so a name stays inside its [ ] quotes. For example, "a]b"
        ''' becomes "[a]]b]".
        ''' </summary>
        Private Function EscapeIdentifier(ByVal name As String) As String
            Return name.Replace("]", "]]")
        End Function

        ''' <summary>
        ''' Returns one column definition ending in a comma, such as "[Nome] [nVarChar] (150)
        ''' NULL,". CreateTable uses it as written, and AlterTable removes the trailing comma.
        ''' </summary>
        Private Function GetFieldScript(ByVal fieldConfig As ControlConfig) As String

            Dim dbType As String = GetDBType(fieldConfig.DBType, fieldConfig.Sensivel)

            Dim fieldScript As String = String.Format("[{0}] [{1}]", EscapeIdentifier(fieldConfig.Apelido), dbType)
            Dim fieldSize As Integer

            If dbType.Equals("nVarChar") Then
                fieldSize = GetDBSize(fieldConfig.DBType, fieldConfig.DBMaxLenght, fieldConfig.Sensivel)
                ' A text size above 2000 becomes (MAX). For example, a size of 3000 gives "(MAX)",
                ' while 2000 gives "(2000)".
                If fieldSize > 2000 Then
                    fieldScript = String.Format("{0} (MAX)", fieldScript)
                Else
                    fieldScript = String.Format("{0} ({1})", fieldScript, fieldSize)
                End If
            ElseIf dbType.Equals("Decimal") Then
                ' Decimals always use a precision of 18, and the Precisao property sets the scale,
                ' which is 2 by default.
                fieldSize = fieldConfig.GetPropertyValue(Of Integer)("Precisao", 2)
                fieldScript = String.Format("{0} (18,{1})", fieldScript, fieldSize)
            End If

            ' A user-id field defaults to 0, and a unique-identifier field defaults to newid().
            ' Both are NOT NULL, so rows that already exist receive the default when such a column
            ' is added. All other fields are nullable.
            If fieldConfig.GetPropertyValue(Of Boolean)("IsUserID", False) Then
                fieldScript &= " NOT NULL DEFAULT 0,"
            ElseIf fieldConfig.GetPropertyValue(Of Boolean)("IsUniqueIdentifier", False) Then
                fieldScript &= " NOT NULL DEFAULT newid(),"
            Else
                fieldScript &= "  NULL,"
            End If

            Return fieldScript

        End Function
        ''' <summary>
        ''' Adds the missing columns, drops the columns named in deleteFields, and widens text
        ''' columns or changes decimal scale. All of these statements run as one script through
        ''' FormItems.ExecutaScript.
        ''' </summary>
        Private Function AlterTable(ByVal formConfig As FormularioConfig, ByVal deleteFields As IEnumerable(Of String)) As CompilerReturn

            Dim compReturn As New CompilerReturn

            Try

                formConfig.Apelido = formConfig.Apelido.Trim
                If deleteFields Is Nothing Then deleteFields = New List(Of String)

                Dim fieldsToCreate As New List(Of ControlConfig)
                Dim fieldsToAlter As New List(Of ControlConfig)

                Dim tableFields As IEnumerable(Of FormFieldInfo) = FormItems.ListCampos(formConfig.Apelido)
                Dim moduleFields As IEnumerable(Of ControlConfig) = ConfigurationManager.GetFieldsConfiguration(formConfig, True)

                For Each dbField In moduleFields
                    Dim moduleField As FormFieldInfo = (From e In tableFields Where e.FieldName.Equals(dbField.Apelido, StringComparison.InvariantCultureIgnoreCase) Select e).FirstOrDefault
                    If moduleField Is Nothing Then
                        'Field not found at database, must be created
                        fieldsToCreate.Add(dbField)
                    Else
                        'Verify if the type is the same and, if varchar, the new size
                        If GetDBFormattedType(moduleField.FieldType).Equals("nVarChar") Then
                            ' A text column is altered only when the required size is larger, so
                            ' existing data is never truncated.
                            If moduleField.FieldSize < GetDBSize(dbField.DBType, dbField.DBMaxLenght, dbField.Sensivel) Then
                                fieldsToAlter.Add(dbField)
                            End If
                        ElseIf GetDBType(moduleField.FieldType, False).Equals("Decimal") Then
                            If moduleField.Precision <> dbField.GetPropertyValue(Of Integer)("Precisao", 2) Then
                                fieldsToAlter.Add(dbField)
                            End If
                        End If
                    End If
                Next

                For Each tableColumn In tableFields
                    Dim moduleField As ControlConfig = (From f In moduleFields Where f.Apelido.Equals(tableColumn.FieldName, StringComparison.InvariantCultureIgnoreCase) Select f).FirstOrDefault
                    If moduleField Is Nothing Then
                        ' A column that is missing from the configuration and not named for
                        ' deletion is kept. It only produces a warning, and the match on its name
                        ' is exact.
                        If Not deleteFields.Contains(tableColumn.FieldName) Then
                            compReturn.AddMessage(String.Format(MngGlossary.GetText("msgcolkept"), tableColumn.FieldName), CompilerReturn.CompileMessage.MessageType.Warning)
                        End If
                    End If
                Next

                ' When there is nothing to add, drop or alter, no script runs, and the result
                ' holds only the msgcolkept warnings.
                If fieldsToCreate.Any OrElse deleteFields.Any OrElse fieldsToAlter.Any Then

                    Dim updateScript As New StringBuilder

                    If fieldsToCreate.Any Then
                        For Each fld In fieldsToCreate
                            updateScript.Append(String.Format("ALTER TABLE [{0}] ADD ", EscapeIdentifier(formConfig.Apelido)))
                            Dim fieldScript As String = GetFieldScript(fld)
                            ' The trailing comma from GetFieldScript is removed because each ALTER
                            ' statement stands on its own.
                            updateScript.AppendLine(fieldScript.Substring(0, fieldScript.Length - 1))
                        Next
                    End If
                    If deleteFields.Any Then
                        For Each fld In deleteFields
                            ' Names in deleteFields are bracket-escaped here in the same way
                            ' EscapeIdentifier escapes them.
                            updateScript.AppendLine(String.Format("ALTER TABLE [{0}] DROP COLUMN [{1}]", EscapeIdentifier(formConfig.Apelido), fld.Replace("]", "]]")))
                        Next
                    End If

                    If fieldsToAlter.Any Then
                        For Each fld In fieldsToAlter
                            updateScript.Append(String.Format("ALTER TABLE [{0}] ALTER COLUMN ", EscapeIdentifier(formConfig.Apelido)))
                            Dim fieldScript As String = GetFieldScript(fld)
                            ' ALTER COLUMN uses the full definition from GetFieldScript, so it
                            ' also sets the column's nullability and its type as mapped by
                            ' GetDBType.
                            updateScript.AppendLine(fieldScript.Substring(0, fieldScript.Length - 1))
                        Next
                    End If

                    If Not FormItems.ExecutaScript(updateScript.ToString) Then
                        compReturn.AddMessage(MngGlossary.GetText("errtbupd"), CompilerReturn.CompileMessage.MessageType.Error)
                    Else
                        compReturn.AddMessage(MngGlossary.GetText("msgsuccesstbupd"), CompilerReturn.CompileMessage.MessageType.Success)
                    End If
                Else
                    Return compReturn
                End If
            Catch ex As Exception
                ' Any exception is logged through Events and turned into an errtbupd error
                ' message, so callers always receive a CompilerReturn.
                Events.Raise(EventTypes.Error, "Forms.AlterTable", ex.ToString, 111000)
                compReturn.AddMessage(MngGlossary.GetText("errtbupd"), CompilerReturn.CompileMessage.MessageType.Error)
            End Try

            Return compReturn

        End Function

    End Module

End Namespace
