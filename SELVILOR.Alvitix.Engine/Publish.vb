Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Linq
Imports SELVILOR.Alvitix.Management
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.AccessManagement.AdvancedManagement

''' <summary>
''' Steps run in order (database, publish snapshot, field updates, build). Any failure throws
''' and stops later steps, and earlier steps are not undone here.
''' </summary>
Public Module Publish
    ''' <summary>
    '''     Publish a form.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub PublishForm(formId As Integer, Optional userId As Integer = Nothing)
        ' An Id of 0 counts as not found, the same as Nothing.
        Dim formInfo As Objects.Form = Management.Form.GetInfo(formId)

        ' Check that we have the initial form information.
        If formInfo Is Nothing OrElse formInfo.Id = 0 Then _
            Throw New Exception(String.Format("Cannot fetch form configuration information for {0}.", formId))

        ' The list includes fields marked for deletion. They are left out of the schema and
        ' snapshot, but UpdateFormFields still needs them to delete them.
        Dim fieldsInfo = Management.FormField.List(formId, True, Nothing, True)

        ' Check that we have the fields information.
        If fieldsInfo Is Nothing OrElse fieldsInfo.Count = 0 Then _
            Throw New Exception(String.Format("Cannot fetch fields configuration for {0}.", formInfo.Title))

        ' Create the database using the same method which is used to create
        ' the live forms (Agile Form Designer).
        CreateDatabase(formInfo, fieldsInfo)

        ' Save the form publish information
        Dim publishId = SavePublishedInfo(formInfo, userId, fieldsInfo)

        ' A publish id of 0 means Create did not assign an id to the record.
        If publishId = 0 Then _
            Throw New Exception("Error saving publish information for the form!")

        ' Update the information about publishing of individual fields
        UpdateFormFields(formInfo, fieldsInfo, userId)

        ' Build the form, including the data structure and the source code for accessing this
        ' data structure.
        Build.BuildForm(formId, publishId)
    End Sub

    ''' <summary>
    '''     Prepare and save general publishing information.
    ''' </summary>
    ''' <returns>the id of the saved publish information</returns>
    ''' -----------------------------------------------------------------------------
    Private Function SavePublishedInfo(formInfo As Objects.Form, userId As Integer, fieldsInfo As IEnumerable(Of Objects.FormField)) _
        As Integer
        Dim formData As New Objects.PublishedForm.PublishedConfig
        ' This is a deferred query, so it is evaluated again in CreateDataStructureModel and
        ' during serialization.
        formData.Fields = From f In fieldsInfo Where f.Delete = False Select f
        formData.DataSources = Management.DataSource.List(formInfo.Id, True, Nothing, True)
        formData.DataStructure = CreateDataStructureModel(formInfo, formData.Fields)

        Dim publishedInfo = New Objects.PublishedForm
        With publishedInfo
            .FormId = formInfo.Id
            .PublishDate = Now()

            ' Set the publisher userID (if the information is not provided, 
            ' get it from the current context).
            If userId > 0 Then
                ' userId defaults to 0, so the current user is used when no id is passed.
                ' PublisherId stays unset when neither is available.
                .PublisherId = userId
            ElseIf UserInfoManager.CurrentUser IsNot Nothing Then
                .PublisherId = UserInfoManager.CurrentUser.Id
            End If

            ' Save the current form configuration and fields information
            .Configuration = Management.Tools.SerializeInfo(formData)
            .Source = String.Empty
        End With

        Management.PublishedForm.Create(publishedInfo)

        ' Relies on Create setting Id on publishedInfo.
        Return publishedInfo.Id
    End Function

    ''' <summary>
    '''     Update the information about publishing of individual fields.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub UpdateFormFields(formInfo As Objects.Form, fieldsInfo As IEnumerable(Of Objects.FormField), userId As Integer)
        ' Throwing here means an empty list never gets the form marked as published.
        If fieldsInfo Is Nothing OrElse fieldsInfo.Count = 0 Then _
            Throw _
                New Exception(String.Format("Cannot fetch fields configuration for {0} [{1}].",
                                            formInfo.Title, formInfo.Id))

        For Each fieldInfo In fieldsInfo
            ' Fields already published keep their first PublishDate and are not updated again.
            If fieldInfo.Delete Then
                ' If the field is marked for deletion, perform actual deletion.
                Management.FormField.Delete(fieldInfo.Id)
            ElseIf Not fieldInfo.PublishDate.HasValue Then
                ' Otherwise update the publishing information for the field.
                fieldInfo.PublishDate = Now()
                Management.FormField.Update(fieldInfo, formInfo.CompatibleFormat)
            End If
        Next

        formInfo.PublishDate = Now()
        ' Stores userId when given, otherwise the current user, the same as the publish record.
        If userId > 0 Then
            formInfo.PublisherId = userId
        ElseIf UserInfoManager.CurrentUser IsNot Nothing Then
            formInfo.PublisherId = UserInfoManager.CurrentUser.Id
        Else
            formInfo.PublisherId = userId
        End If
        Management.Form.Update(formInfo)
    End Sub

    ''' <summary>
    '''     Publish target data structure model.
    ''' </summary>
    ''' <remarks>
    '''     The created definition is intentionally trimmed and does not contain any unnecessary formatting.
    ''' </remarks>
    ''' <returns>
    '''     Xml listing the fields and basic information.
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    Private Function CreateDataStructureModel(formConfig As Objects.Form, fieldsInfo As IEnumerable(Of Objects.FormField)) As String
        ' XElement throws if the table name is not a valid XML name.
        Dim result As New XElement(formConfig.TableName)
        Dim distinctNames As New List(Of String)()

        ' Each field contains the necessary information. When the field is part of a reference group
        ' (lookup field), we have to take into account its element name and its column name.
        ' Because of that, the reference GroupID field will only be added once, the first time the
        ' source path is found.
        ' The path for a simple field is the name of the table/ the word "Item" / Field preserving the
        ' original field element name.
        For Each field In From f In fieldsInfo
                              Where Not f.Delete _
                                    AndAlso f.DataFields IsNot Nothing _
                                    AndAlso f.DataFields.Count > 0 Select f

            For Each source In field.DataFields
                ' FieldFormat puts the column name in {0}. For example, "{0}_ID" with column
                ' "CITY" gives "CITY_ID". Names already seen are skipped, so a reference group
                ' field shared by several sources is added only once.
                Dim actualName As String = String.Format(source.FieldFormat, field.ColumnName)

                If Not distinctNames.Contains(actualName) Then
                    distinctNames.Add(actualName)

                    ' The element name uses the field Name while the duplicate check uses
                    ' ColumnName. Two fields with different columns but the same Name
                    ' therefore produce two elements with the same name.
                    Dim displayName As String = String.Format(source.FieldFormat, field.Name)

                    ' For table "Orders" and display name "City", sourcepath is
                    ' "Orders/Item/@City".
                    result.Add(
                        New XElement(displayName,
                                     New XAttribute("type", GetOutputType(field, source)),
                                     New XAttribute("pkey", GetPKValue(field.ColumnName, formConfig.CompatibleFormat)),
                                     New XAttribute("sourcepath",
                                                    String.Format("{0}/Item/@{1}", formConfig.TableName,
                                                                  displayName))
                                    )
                        )
                End If
            Next
        Next

        ' Returns the XML on one line with no indentation.
        Return result.ToString(SaveOptions.DisableFormatting)
    End Function

    Private Function GetPKValue(columnName As String, compatible As Boolean) As String
        ' The case-insensitive match against the compatibility-dependent key name marks the
        ' primary key column with "1".
        If columnName.Equals(Defaults.GetPKFieldName(compatible), StringComparison.OrdinalIgnoreCase) Then Return "1"
        Return "0"
    End Function

    ''' <summary>
    '''     Return output type for the specified field type.
    ''' </summary>
    ''' <param name="formField">Form field information.</param>
    ''' <param name="dataField">Data source information.</param>
    ''' <returns>
    '''     The type of data for the specified field.
    ''' </returns>
    ''' <remarks>
    '''     The output type specifies how the data should be manipulated prior to serialization.
    '''     The output can take three values: `N`, `D` or `A`.
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function GetOutputType(formField As Objects.FormField, dataField As FieldDataConfig) As String
        Dim safeFieldType = dataField.FieldType

        ' Location fields of the other type are treated as text, so they get "A" instead of
        ' "N".
        If TypeOf formField Is LocationField AndAlso safeFieldType = Objects.Constants.FieldTypeValues.OtherType Then _
            safeFieldType = Objects.Constants.FieldTypeValues.TextType

        ' Number, other and money map to N; date maps to D; every other type, including
        ' unknown ones, maps to A.
        Select Case safeFieldType
            Case Objects.Constants.FieldTypeValues.NumberType,
                 Objects.Constants.FieldTypeValues.OtherType,
                 Objects.Constants.FieldTypeValues.MoneyType
                Return "N"
            Case Objects.Constants.FieldTypeValues.DateType
                Return "D"
            Case Else
                Return "A"
        End Select
    End Function
End Module
