''' <summary>
''' Turns a form's fields into the flat list of data columns they need. Each FieldDataConfig of a
''' field yields one DataField, whose column name and name come from formatting the config's
''' FieldFormat with the field's ColumnName and Name. List loads a form's fields and hands them to
''' GetDataFields. Non-multiple configs must give distinct column names, while IsMultiple columns
''' are added once.
''' </summary>
Public Class DataFields
    Public Shared Function List(formId As Integer) As IEnumerable(Of Objects.DataField)

        Dim fieldsList As IEnumerable(Of Objects.FormField) = FormField.List(formId, True, Nothing, True)


        Return GetDataFields(fieldsList)

    End Function

    Public Shared Function GetDataFields(fieldsInfo As IEnumerable(Of Objects.FormField)) As IEnumerable(Of Objects.DataField)

        ' Null or empty input gives Nothing rather than an empty list, so callers must check for
        ' Nothing.
        If fieldsInfo Is Nothing OrElse fieldsInfo.Count = 0 Then Return Nothing

        Dim FieldsList As New List(Of Objects.DataField)


        ' Holds formatted names of non-multiple configs only, so multiple configs never trigger
        ' the uniqueness exception.
        Dim ColumnNames As New List(Of String)

        For Each fieldInfo As Objects.FormField In fieldsInfo
            If Not fieldInfo.DataFields Is Nothing AndAlso fieldInfo.DataFields.Count <> 0 Then

                For Each configField As Objects.FieldDataConfig In fieldInfo.DataFields
                    Dim defaultValue As String = configField.DefaultValue


                    If configField.IsMultiple Then

                        ' A deleted field is skipped when a live field has the same raw
                        ' ColumnName, so the live one supplies the column.
                        If fieldInfo.Delete AndAlso fieldsInfo.Where(Function(d) d.ColumnName = fieldInfo.ColumnName AndAlso Not d.Delete).Any() Then Continue For
                        ' For example, two live fields on "Tags" with FieldFormat "{0}" add "Tags"
                        ' only once.
                        If Not fieldInfo.Delete AndAlso FieldsList.Where(Function(d) d.ColumnName = String.Format(configField.FieldFormat, fieldInfo.ColumnName)).Any() Then Continue For

                    Else
                        ' Deleted fields are checked here too, so a deleted and a live
                        ' non-multiple field on one column also throw.
                        If ColumnNames.Where(Function(l) l.Equals(
                            String.Format(configField.FieldFormat,fieldInfo.ColumnName))) IsNot Nothing _
                            AndAlso ColumnNames.Where(Function(l) l.Equals(
                            String.Format(configField.FieldFormat,fieldInfo.ColumnName))).Count <> 0 Then
                            Throw New Objects.Exceptions.UniqueColumnException("There are two or more controls using same column name",
                            String.Format(configField.FieldFormat, fieldInfo.ColumnName))
                        Else
                            ColumnNames.Add(
                            String.Format(configField.FieldFormat, fieldInfo.ColumnName))
                        End If


                    End If

                    Dim dataField As New Objects.DataField
                    With dataField
                            .ColumnName = String.Format(configField.FieldFormat, fieldInfo.ColumnName)
                            .DataId = configField.Id
                            .DefaultValue = defaultValue
                            .Delete = fieldInfo.Delete
                            .FieldSize = configField.FieldSize
                            .FieldType = configField.FieldType
                            ' Id is the form field's and DataId the config's, so several
                            ' DataFields can share one Id.
                            .Id = fieldInfo.Id
                            .IsNullable = configField.IsNullable
                            .PublishDate = fieldInfo.PublishDate
                            .Name = String.Format(configField.FieldFormat, fieldInfo.Name)

                        End With

                        FieldsList.Add(dataField)
                    Next


            End If
        Next

        Return FieldsList

    End Function

End Class
