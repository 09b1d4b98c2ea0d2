' Manages form field definitions stored through DBContext: lookup by id or by form and column
' name, listing with optional typed conversion, creation, update and deletion. Create and Update
' both run CheckItem first, which derives and normalizes Name and ColumnName, caps image field
' sizes and rejects a name already used by another field of the same form, using List with
' typedList False for that check. Create also rejects a second field with the same column name on
' the form unless the new field's default data field is multiple and no existing match shares its
' GUID or name. Update removes stored data configurations only when the field arrives with no data
' fields.
Imports SELVILOR.Alvitix.Objects
Imports SELVILOR.Alvitix.Objects.Exceptions
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.Expressions
Imports DrataVia.DataMapper.Filter
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper.Sort
Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement

Public Class FormField

#Region " Public "

    Public Shared Function GetInfo(id As Integer) As Objects.FormField
        Return DBContext.GetItem(Of Objects.FormField)(id)
    End Function

    ''' <summary>
    ''' The stored field is passed through TypeConverter, so the caller receives the typed object,
    ''' declared only as Object.
    ''' </summary>
    Public Shared Function GetTypedInfo(id As Integer) As Object
        Return Objects.TypeConverter.GetTypedObj(DBContext.GetItem(Of Objects.FormField)(id))
    End Function

    ''' <summary>
    ''' FormId and ColumnName are combined with AND, results are sorted by Order ascending, and the
    ''' first match or Nothing is returned.
    ''' </summary>
    Public Shared Function GetbyColumnName(formId As Integer, columnName As String) As Objects.FormField
        Dim fFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("FormId", IListFilter.CompareType.Equal, formId))
        fFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ColumnName", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, columnName)))
        Return DBContext.ListItems(Of Objects.FormField)(CreateSortList("Order", True), fFilter).FirstOrDefault
    End Function

    Public Shared Sub Delete(id As Integer)
        DBContext.DeleteItem(Of Objects.FormField)(CStr(id), String.Empty)
    End Sub

    ''' <summary>
    ''' CheckItem runs before the duplicate lookup, so the filter below uses the normalized,
    ''' upper-cased and possibly prefixed ColumnName.
    ''' </summary>
    Public Shared Sub Create(itemInfo As Objects.FormField, compatible As Boolean)
        CheckItem(itemInfo, compatible)

        Dim fFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("FormId", IListFilter.CompareType.Equal, itemInfo.FormId))
        fFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("ColumnName", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemInfo.ColumnName)))

        Dim existsFields As IEnumerable(Of Objects.FormField) = DBContext.ListItems(Of Objects.FormField)(Nothing, fFilter)
        ' A shared column name is tolerated only for nested fields, meaning the data field
        ' returned by GetDataField("") exists and is multiple.
        If existsFields IsNot Nothing AndAlso existsFields.Any Then
            'Check Nested Fields
            If itemInfo.GetDataField("") Is Nothing OrElse Not itemInfo.GetDataField("").IsMultiple Then
                Throw New Exception($"Duplicated field definition for {itemInfo.ColumnName} on form {itemInfo.FormId}!")
            Else
                ' Even for multiple data fields, a match on GUID or on a case-insensitive Name
                ' still rejects the new definition.
                If existsFields.Where(Function(i As Objects.FormField) i.GUID = itemInfo.GUID OrElse i.Name.Equals(itemInfo.Name, StringComparison.OrdinalIgnoreCase)).Select(Function(i As Objects.FormField) i).Any Then
                    Throw New Exception($"Duplicated field definition for {itemInfo.ColumnName} on form {itemInfo.Name}!")
                End If
            End If
        End If
        DBContext.AddItem(itemInfo)
    End Sub

    Public Shared Sub Update(itemInfo As Objects.FormField, compatible As Boolean)
        CheckItem(itemInfo, compatible)
        DBContext.UpdateItem(itemInfo)

        ' Runs after the field row itself has been updated.
        UpdateDataFields(itemInfo)
    End Sub

    ''' <summary>
    ''' Acts only when DataFields is Nothing or empty, deleting every FieldDataConfig whose Field.Id
    ''' equals this field's Id, loaded as full objects; fields that still carry data fields are left
    ''' untouched here.
    ''' </summary>
    Private Shared Sub UpdateDataFields(itemInfo As Objects.FormField)
        If itemInfo.DataFields Is Nothing OrElse itemInfo.DataFields.Count <= 0 Then
            Dim iFields As IEnumerable(Of FieldDataConfig) = DBContext.ListItems(Of FieldDataConfig)(Nothing, Filter.CreateFilter(Expressions.CreateFilter("Field.Id", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equal, itemInfo.Id)), Nothing, 0, 0, Nothing, True, CacheType.FullObject)
            For Each dField As FieldDataConfig In iFields
                DBContext.DeleteItem(Of FieldDataConfig)(dField)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Example: Name and ColumnName blank, Title "First  Name" becomes "First__Name", then
    ''' "First_Name"; ColumnName copies it, Name then loses its underscores while ColumnName keeps
    ''' them, so IsValidName accepts ColumnName without a prefix.
    ''' </summary>
    Private Shared Sub CheckItem(ByRef iteminfo As Objects.FormField, compatible As Boolean)
        If String.IsNullOrWhiteSpace(iteminfo.Name) Then
            If Not String.IsNullOrWhiteSpace(iteminfo.ColumnName) AndAlso (iteminfo.DataFields Is Nothing OrElse Not iteminfo.DataFields.Where(Function(i As FieldDataConfig) i.IsMultiple).Select(Function(i As FieldDataConfig) i).Any) Then
                iteminfo.Name = iteminfo.ColumnName
            ElseIf Not String.IsNullOrWhiteSpace(iteminfo.Title) Then
                ' Replace("__","_") makes a single pass, so three spaces still leave two
                ' underscores; RemoveSpecialChars later drops the empty part between them.
                iteminfo.Name = iteminfo.Title.Replace(" ", "_").Replace("__", "_")
            End If
        End If
        ' ColumnName is copied from Name before either is normalized.
        If String.IsNullOrWhiteSpace(iteminfo.ColumnName) Then iteminfo.ColumnName = iteminfo.Name
        If String.IsNullOrWhiteSpace(iteminfo.Name) Then
            Throw New Exception("Field information invalid ! Missing field name.")
        End If
        ' Name loses all underscores while ColumnName keeps them as separators, so the two can
        ' differ after this step.
        iteminfo.Name = RemoveSpecialChars(iteminfo.Name).Replace("_", String.Empty)
        iteminfo.ColumnName = RemoveSpecialChars(iteminfo.ColumnName).ToUpper
        If String.IsNullOrWhiteSpace(iteminfo.Name) Then
            Throw New Exception("Field information invalid ! Field name does not contain valid characters.")
        End If
        ' A prefix is added only when the column name has no underscore, no existing prefix and is
        ' none of the reserved names checked in IsValidName.
        If Not IsValidName(iteminfo.ColumnName, compatible) Then
            iteminfo.ColumnName = SELVILOR.Alvitix.Objects.Defaults.FieldPrefix & iteminfo.ColumnName
        End If
        If iteminfo.DataFields IsNot Nothing Then
            For Each dField As FieldDataConfig In iteminfo.DataFields
                ' Image data fields are capped at a size of 35; larger values are silently
                ' reduced.
                If dField.FieldType = Constants.FieldTypeValues.FieldImage AndAlso dField.FieldSize > 35 Then
                    dField.FieldSize = 35
                End If
            Next
        End If

        ' The ByRef parameter is copied to locals because Visual Basic does not allow a ByRef
        ' parameter inside a lambda.
        Dim fieldName As String = iteminfo.Name
        Dim fieldId As Integer = iteminfo.Id
        Dim existingFields As IEnumerable(Of Objects.FormField) = List(iteminfo.FormId, False)
        ' Compares the normalized Name case-sensitively with the stored names of the same form,
        ' skipping the record with the same Id so an update does not collide with itself.
        If existingFields IsNot Nothing AndAlso existingFields.Where(Function(f As Objects.FormField) f.Name = fieldName AndAlso f.Id <> fieldId).Select(Function(f As Objects.FormField) f).Any Then
            Throw New FieldExistsException($"A field with the name {fieldName} already exists in the form!")
        End If
    End Sub

    ''' <summary>
    ''' The input is split on underscores, blank parts are skipped, and each remaining part is
    ''' passed through ClearString, upper-cased and stripped of characters that are neither word nor
    ''' whitespace before the parts are rejoined with single underscores; "__a__b" yields "A_B" when
    ''' ClearString leaves those letters unchanged.
    ''' </summary>
    Private Shared Function RemoveSpecialChars(fieldName As String) As String
        Dim strElements() As String = fieldName.Split("_"c)
        Dim output As New System.Text.StringBuilder
        Dim cleanElement As String
        For i As Integer = 0 To UBound(strElements)
            If Not String.IsNullOrWhiteSpace(strElements(i)) Then
                cleanElement = DrataVia.Library.Text.ClearString(strElements(i)).ToUpper
                cleanElement = System.Text.RegularExpressions.Regex.Replace(cleanElement, "[^\w\s]", String.Empty)
                If output.Length > 0 Then output.Append("_")
                output.Append(cleanElement)
            End If
        Next
        Return output.ToString
    End Function

    ''' <summary>
    ''' Returns True for any name containing an underscore, carrying the field prefix, or matching a
    ''' reserved field name; the primary key, identifier and user id names depend on the compatible
    ''' flag, and all comparisons ignore case.
    ''' </summary>
    Private Shared Function IsValidName(columnName As String, compatible As Boolean) As Boolean
        If columnName.Contains("_") Then
            Return True
        End If
        If columnName.StartsWith(Objects.Defaults.FieldPrefix, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        If columnName.Equals(Objects.Defaults.GetPKFieldName(compatible), StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        If columnName.Equals(Objects.Defaults.GetIdentifierFieldName(compatible), StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        If columnName.Equals(Objects.Defaults.ParentGUIDFieldName, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        If columnName.Equals(Objects.Defaults.RelatedIdFieldName, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        If columnName.Equals(Objects.Defaults.GetUserIdFieldName(compatible), StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function List(formId As Integer, Optional ByVal typedList As Boolean = True, Optional ByVal sortField As String = Nothing, Optional ByVal ascending As Boolean = True) As IEnumerable(Of Objects.FormField)
        Dim fFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter("FormId", IListFilter.CompareType.Equal, formId))

        ' Fields are always read sorted by Order ascending.
        Dim fields As IEnumerable(Of Objects.FormField) = DBContext.ListItems(Of Objects.FormField)(CreateSortList("Order", True), fFilter)
        If fields Is Nothing OrElse Not fields.Any Then
            ' An empty form yields Nothing rather than an empty sequence, so callers must check
            ' for Nothing.
            Return Nothing
        Else
            If Not typedList Then
                Return fields
            Else
                ' Each stored field is replaced by its typed counterpart from TypeConverter,
                ' keeping the Order sequence.
                Dim response As New List(Of Objects.FormField)
                For i As Integer = 0 To fields.Count - 1
                    response.Add(Objects.TypeConverter.GetTypedObj(fields.ElementAtOrDefault(i)))
                Next
                Return response
            End If
        End If
    End Function

    ''' <summary>
    ''' Applies the same typed conversion as List to a sequence already in hand, without querying;
    ''' formFields must not be Nothing.
    ''' </summary>
    Public Shared Function ConvertToTypedFields(formFields As IEnumerable(Of Objects.FormField)) As IEnumerable(Of Objects.FormField)
        Dim response As New List(Of Objects.FormField)
        For i As Integer = 0 To formFields.Count - 1
            response.Add(Objects.TypeConverter.GetTypedObj(formFields.ElementAtOrDefault(i)))
        Next
        Return response
    End Function

#End Region

End Class
