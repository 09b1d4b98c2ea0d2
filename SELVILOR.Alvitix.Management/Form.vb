Option Strict On
Option Explicit On

Imports System.IO
Imports SELVILOR.Alvitix.Objects
Imports DrataVia
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.DataAccess
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement

'***************************************************************
' Summary:	The formManagement object allows the management of 
'           the metadata defining a data collecting form.
'***************************************************************
Public Class Form

#Region "Retrieval"

    '***************************************************************
    ' Summary:	Retrieves the information for the Form with the 
    '           specified Id.
    '
    ' Parameters:	id - The (system-assigned) Id of the Form
    '
    ' Returns:	The requested FormInfo.
    '***************************************************************
    Public Shared Function GetInfo(id As Integer) As Objects.Form
        ' Uses CacheType.Smart; call the two-argument overload to choose another cache mode.
        Return GetInfo(id, CacheType.Smart)
    End Function

    Public Shared Function GetInfo(id As Integer, cacheType As CacheType) As Objects.Form
        Return DBContext.GetItem(Of Objects.Form)(id, Nothing, Nothing, cacheType)
    End Function

    Public Shared Function GetInfobyGUID(formGUID As String) As Objects.Form
        ' Looks the form up by its GUID column rather than by the numeric Id.
        Return DBContext.FindItem(Of Objects.Form)("GUID", formGUID, Nothing, Nothing)
    End Function

    Public Shared Function ListByGUID(releaseIdentifier As String) As IEnumerable(Of Objects.Form)
        Dim sort As List(Of Interfaces.ISortCriteria) = DataMapper.Sort.CreateSortList("Title", True)
        ' An exact match on ReleaseIdentifier, sorted by Title ascending; the name ListByGUID
        ' is kept as it stands.
        Dim filter As DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("ReleaseIdentifier", Interfaces.IListFilter.CompareType.Equals, releaseIdentifier))
        Return DBContext.ListItems(Of Objects.Form)(sort, filter, Nothing, 0, 0, Nothing)
    End Function

    '***************************************************************
    ' Summary:	Lists all Forms for all areas
    '
    ' Parameters:	None
    '
    ' Returns:	The list.
    '***************************************************************
    Public Shared Function List() As IEnumerable(Of Objects.Form)
        Return ListForms()
    End Function

    '***************************************************************
    ' Summary:	Lists all Forms for the specified area
    '
    ' Parameters:	areaId - The Id of the area to be listed
    '
    ' Returns:	The list.
    '***************************************************************
    Public Shared Function List(areaId As Integer) As IEnumerable(Of Objects.Form)

        Return ListForms(areaId)

    End Function

    '***************************************************************
    ' Summary:	Lists all Forms for the specified area
    '
    ' Parameters:	areaId - The Id of the area to be listed
    '
    ' Returns:	The list.
    '***************************************************************
    Public Shared Function List(areaId As Integer, publishedOnly As Boolean) As IEnumerable(Of Objects.Form)

        ' An areaId of 0 lists published forms across all areas, because ListForms only adds
        ' the area filter for a non-zero Id.
        Return ListForms(areaId, , , publishedOnly)

    End Function

    '***************************************************************
    ' Summary:	Lists all Forms for the specified area, title or alias
    '
    ' Parameters:	areaId - The Id of the area to be listed
    '               titleOrAlias - The Title or Alias to be filtered on
    '
    ' Returns:	The list.
    '***************************************************************
    Public Shared Function List(areaId As Integer, titleOrAlias As String) As IEnumerable(Of Objects.Form)

        ' The text is matched as a case-insensitive substring against either Title or Alias.
        Return ListForms(areaId, , titleOrAlias)

    End Function


    '***************************************************************
    ' Summary:	Lists all Forms for all areas based on their alias
    '
    ' Parameters:	formAlias - The alias to be filtered on
    '
    ' Returns:	The list.
    '***************************************************************
    Public Shared Function ListByAlias(formAlias As String) As IEnumerable(Of Objects.Form)
        ' Area 0 means no area filter; the alias is a case-insensitive substring match, so
        ' "news" also returns "newsletter".
        Return ListForms(0, formAlias)
    End Function

    '***************************************************************
    ' Summary:	Lists all Forms for the specified area
    '
    ' Parameters:	areaId - The Id of the area to be listed
    '
    ' Returns:	The list.
    '***************************************************************
    Public Shared Function List(areaId As Integer,
                                Optional sortField As String = Nothing,
                                Optional ascending As Boolean = True,
                                Optional maximumRows As Integer = 0,
                                Optional startRowIndex As Integer = 0) As IEnumerable(Of Objects.Form)

        ' A call with only an Integer and one String binds to the titleOrAlias overload rather
        ' than this one, because Visual Basic prefers the overload that needs no omitted
        ' optional arguments. Name sortField to reach this overload.
        Return ListForms(areaId, , , , sortField, ascending, maximumRows, startRowIndex)

    End Function

    '***************************************************************
    ' Summary:	Lists all Forms for the specified area
    '
    ' Parameters:	areaId - The Id of the area to be listed, 0 to list all
    '               alias - The alias of the area to be listed
    '               publishedOnly - Only list those marked as published
    '
    ' Returns:	The list.
    '***************************************************************
    Private Shared Function ListForms(Optional areaId As Integer = 0,
                                Optional formAlias As String = Nothing,
                                Optional titleOrAlias As String = Nothing,
                                Optional publishedOnly As Boolean = False,
                                Optional sortField As String = Nothing,
                                Optional ascending As Boolean = True,
                                Optional maximumRows As Integer = 0,
                                Optional startRowIndex As Integer = 0) As IEnumerable(Of Objects.Form)

        ' A blank or whitespace sort field falls back to Title.
        If String.IsNullOrWhiteSpace(sortField) Then sortField = "Title"

        Dim forms As IEnumerable(Of Objects.Form)

        Dim sortCriteria As List(Of Interfaces.ISortCriteria) = DataMapper.Sort.CreateSortList(sortField, ascending)

        ' Title becomes a secondary ascending sort so that rows which tie on the chosen field
        ' come back in a stable order. The comparison is case-sensitive, so "title" adds a
        ' second Title criterion.
        If sortField <> "Title" Then
            sortCriteria.Add(DataMapper.Sort.CreateSortCriteria("Title", True))
        End If

        ' Filters are only built for criteria that were supplied. With no criteria the filter
        ' stays Nothing and every form is listed.
        Dim listFilter As DMPAttributes.FilterItem = Nothing
        If areaId <> 0 Then
            AddCriteria(listFilter, DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("AreaId", Interfaces.IListFilter.CompareType.Equals, areaId)))
        End If
        If Not String.IsNullOrWhiteSpace(formAlias) Then
            AddCriteria(listFilter, DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Alias", Interfaces.IListFilter.CompareType.Contains_IgnoreCase, formAlias)))
        End If
        If Not String.IsNullOrWhiteSpace(titleOrAlias) Then
            Dim filter As DMPAttributes.FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Title", Interfaces.IListFilter.CompareType.Contains_IgnoreCase, titleOrAlias))
            ' Title and Alias are combined with OR inside a single criterion, which is then
            ' ANDed with the other criteria.
            filter.OrFilter.Add(DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Alias", Interfaces.IListFilter.CompareType.Contains_IgnoreCase, titleOrAlias)))
            AddCriteria(listFilter, filter)
        End If
        If publishedOnly Then
            ' A form counts as published when PublisherId is non-zero.
            AddCriteria(listFilter, DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("PublisherId", Interfaces.IListFilter.CompareType.Not_Equals, 0)))
        End If

        Dim list As IEnumerable(Of Objects.Form) = DBContext.ListItems(Of Objects.Form)(sortCriteria, listFilter, , maximumRows, startRowIndex)
        ' An empty result comes back as Nothing, not as an empty sequence, so callers must
        ' check for Nothing before enumerating.
        If list IsNot Nothing AndAlso list.Any Then
            forms = list
        Else
            forms = Nothing
        End If
        Return forms

    End Function

    ''' <summary>
    ''' The first criterion becomes the root filter. Every later criterion is appended to the
    ''' root's AndFilter, so all of them must hold.
    ''' </summary>
    Private Shared Sub AddCriteria(ByRef listFilter As DMPAttributes.FilterItem, newFilter As DMPAttributes.FilterItem)
        If listFilter Is Nothing Then
            listFilter = newFilter
        Else
            listFilter.AndFilter.Add(newFilter)
        End If
    End Sub

    '***************************************************************
    ' Summary:	Gets the count of Forms for the specified area
    '
    ' Parameters:	areaId - The Id of the area to be counted
    '
    ' Returns:	The Count.
    '***************************************************************
    Public Shared Function Count(areaId As Integer) As Integer

        Dim listFilter As DMPAttributes.FilterItem = Nothing
        ' An areaId of 0 counts forms in every area. Unlike the List methods, an empty result
        ' gives 0, not Nothing.
        If areaId <> 0 Then
            listFilter = DataMapper.Filter.CreateFilter(
                                    DataMapper.Expressions.CreateFilter(
                                    "AreaId",
                                    Interfaces.IListFilter.CompareType.Equals,
                                    areaId))
        End If


        Return DBContext.CountItems(Of Objects.Form)(listFilter)

    End Function

#End Region

#Region "Maintenance"

    Public Shared Sub LockForm(item As Objects.Form)
        If Not item.IsEditing Then item.IsEditing = True
        ' The lock records the current user as editor and is persisted straight away through
        ' Update.
        item.EditorId = UserInfoManager.CurrentUser.Id
        Update(item)
    End Sub

    Public Shared Sub UnlockForm(item As Objects.Form)
        If item.IsEditing Then item.IsEditing = False
        ' An EditorId of 0 marks the form as having no editor.
        item.EditorId = 0
        Update(item)
    End Sub

    '***************************************************************
    ' Summary:	Adds a new Form to the database
    '
    ' Parameters:	itemInfo - the new Form to be saved
    '               createSystemFields - To create inital system control fields
    '
    '***************************************************************
    Public Shared Sub Create(itemInfo As Objects.Form, Optional createSystemFields As Boolean = True)

        Try
            ' The table check runs before the form row is saved, so ExistingTable reflects the
            ' database as it was before creation.
            itemInfo.ExistingTable = DataAccess.DAContext.TableExists(Objects.Constants.AlvitixDBName, itemInfo.TableName)
            If String.IsNullOrWhiteSpace(itemInfo.TemplateFile) Then itemInfo.TemplateFile = Defaults.TemplateFile
            DBContext.AddItem(Of Objects.Form)(itemInfo)
            ' The system columns need the Id assigned by AddItem, so this step must come after
            ' the form row is saved.
            If createSystemFields Then AddSystemColumns(itemInfo.Id, itemInfo.CompatibleFormat)
            CreateFolder(itemInfo)
        Catch ex As Exception
            ' An Id above zero means the form row was saved before the failure; that row is
            ' removed before the exception is logged and rethrown.
            If itemInfo.Id > 0 Then
                DBContext.DeleteItem(Of Objects.Form)(itemInfo)
            End If
            Events.Raise(EventTypes.ErrorException, "Alvitix.Form.Create", ex.ToString, EventCodes.UnhandledException)
            ' A bare Throw preserves the original stack trace for the caller.
            Throw
        End Try

    End Sub

    Private Shared Sub AddSystemColumns(formId As Integer, formsCompatible As Boolean)

        ' A fresh SystemField is built for each column so that no setting carries over;
        ' otherwise, for example, the 36-character size would leak into the next Integer
        ' column.
        Dim newColumn As SystemField = New SystemField

        ' Field names depend on formsCompatible. The Order values, -10 through -6, fix the
        ' relative sequence of the five system columns.
        newColumn.Name = Defaults.GetPKFieldName(formsCompatible)
        newColumn.FormId = formId
        newColumn.ColumnName = Defaults.GetPKFieldName(formsCompatible)
        newColumn.Order = -10
        newColumn.DataFields(0).FieldType = Objects.Constants.FieldTypeValues.Integer
        newColumn.DataFields(0).IsNullable = False
        FormField.Create(newColumn, formsCompatible)

        newColumn = New SystemField

        newColumn.Name = Defaults.GetUserIdFieldName(formsCompatible)
        newColumn.ColumnName = Defaults.GetUserIdFieldName(formsCompatible)
        newColumn.FormId = formId
        newColumn.Order = -9
        newColumn.DataFields(0).FieldType = Objects.Constants.FieldTypeValues.Integer
        newColumn.DataFields(0).IsNullable = False
        FormField.Create(newColumn, formsCompatible)

        newColumn = New SystemField

        newColumn.Name = Defaults.GetIdentifierFieldName(formsCompatible)
        newColumn.ColumnName = Defaults.GetIdentifierFieldName(formsCompatible)
        newColumn.FormId = formId
        newColumn.Order = -8
        newColumn.DataFields(0).FieldType = Objects.Constants.FieldTypeValues.Text
        ' 36 characters holds a GUID in its hyphenated string form.
        newColumn.DataFields(0).FieldSize = 36
        newColumn.DataFields(0).IsNullable = False
        FormField.Create(newColumn, formsCompatible)

        newColumn = New SystemField

        newColumn.ColumnName = Defaults.ParentGUIDFieldName
        newColumn.FormId = formId
        newColumn.Name = Defaults.ParentGUIDFieldName
        newColumn.Order = -7
        newColumn.DataFields(0).FieldType = Objects.Constants.FieldTypeValues.Text
        newColumn.DataFields(0).FieldSize = 36
        ' The parent GUID and related Id columns are optional and, unlike the three above, are
        ' not marked non-nullable.
        newColumn.IsRequired = False
        FormField.Create(newColumn, formsCompatible)

        newColumn = New SystemField

        newColumn.ColumnName = Defaults.RelatedIdFieldName
        newColumn.FormId = formId
        ' Here the display name (RelatedIdName) differs from the column name
        ' (RelatedIdFieldName).
        newColumn.Name = Defaults.RelatedIdName
        newColumn.Order = -6
        newColumn.DataFields(0).FieldType = Objects.Constants.FieldTypeValues.Integer
        newColumn.IsRequired = False
        FormField.Create(newColumn, formsCompatible)
    End Sub

    '***************************************************************
    ' Summary:	Persists a change to the information for a Form
    '
    ' Parameters:	itemInfo - FormInfo with the updated information
    '
    ' Returns:	None
    '***************************************************************
    Public Shared Sub Update(itemInfo As Objects.Form)

        DBContext.UpdateItem(Of Objects.Form)(itemInfo)

    End Sub

    '***************************************************************
    ' Summary:	Deletes a Form from the database
    '
    ' Parameters:	id - the FormId of the object to be deleted
    '
    ' Returns:	True
    '***************************************************************
    Public Shared Function Delete(id As Integer) As Boolean

        ' The folder and DLLs are removed before the form row, because GetPhysicalPath needs
        ' the form record to build the path. Deleting the row first would leave the folder
        ' behind.
        DeleteFolder(id)
        PublishedForm.DeleteAllDLLs(id)
        DBContext.DeleteItem(Of Objects.Form)(CStr(id), String.Empty)

        ' Always True; failures surface as exceptions instead.
        Return True

    End Function

    '***************************************************************
    ' Summary:	Retrieves the data folder path for the Form with the 
    '           specified Id.
    '
    ' Parameters:	formId - The (system-assigned) Id of the Form
    '
    ' Returns:	The requested folder path.
    '***************************************************************
    Public Shared Function GetPath(formId As Integer) As String

        Dim form As Objects.Form = GetInfo(formId)
        If form Is Nothing Then
            Return String.Empty
        Else

            ' For example, table "Survey" with Id 12 gives "<area data path>/Alvitix/survey_12".
            ' Backslashes become forward slashes for web use. A missing form gives an empty
            ' string.
            Return Path.Combine(Area.GetDataPath(form.AreaId),
                            "Alvitix",
                            String.Format("{0}_{1}",
                                form.TableName.ToLower,
                                formId.ToString)
                                ).Replace("\",
                                        "/")
        End If
    End Function

    '***************************************************************
    ' Summary:	Retrieves the data physical folder path for the Form 
    '           with the specified Id.
    '
    ' Parameters:	formId - The (system-assigned) Id of the Form
    '
    ' Returns:	The requested folder path.
    '***************************************************************
    Public Shared Function GetPhysicalPath(formId As Integer) As String

        Try
            Dim form As Objects.Form = GetInfo(formId)
            ' A missing form returns an empty string, while any exception returns Nothing.
            ' Callers should test with IsNullOrWhiteSpace to cover both.
            If form Is Nothing Then Return String.Empty

            Dim folderPath As String = Path.Combine(Area.GetDataPhysicalPath(form.AreaId),
                                 "Alvitix",
                                 String.Format("{0}_{1}",
                                    form.TableName.ToLower,
                                    formId.ToString)
                                 ).Replace("/", "\")

            ' Every call creates the folder if it is absent, so even lookups have this side
            ' effect.
            Folders.Create(folderPath)

            Return folderPath
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Shared Function GetBasePath() As String

        Return Area.GetDataPhysicalPath(1)

    End Function


    '***************************************************************
    ' Summary:	Creates a data folder for the FormInfo object
    '
    ' Parameters:	itemInfo - FormInfo with the information
    '
    ' Returns:	None
    '***************************************************************
    Private Shared Sub CreateFolder(itemInfo As Objects.Form)

        Dim folderPath As String = GetPhysicalPath(itemInfo.Id)

        ' A blank path means the form was not found or the path could not be built, so no
        ' folder is created.
        If Not String.IsNullOrWhiteSpace(folderPath) Then
            Folders.Create(folderPath)
        End If

    End Sub

    '***************************************************************
    ' Summary:	Deletes a data folder for the specified Form Id
    '
    ' Parameters:	formId - The (system-assigned) Id of the Form
    '
    ' Returns:	None
    '***************************************************************
    Private Shared Sub DeleteFolder(formId As Integer)

        ' Both calls run Folders.Create through GetPhysicalPath, so the folder exists by the
        ' time it is deleted.
        If Not String.IsNullOrWhiteSpace(GetPhysicalPath(formId)) Then
            Folders.Delete(GetPhysicalPath(formId))
        End If

    End Sub

#End Region

End Class
