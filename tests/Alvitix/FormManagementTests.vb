' Checks how the Alvitix management layer stores mobile form definitions and reads them back. Each
' test makes a form through NewForm, adds fields or a data source, then reads it again, sometimes
' with CacheType.NoCache so the cache is bypassed, and compares the stored values.
Imports SELVILOR.Alvitix
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.Library.CacheManagement
Imports Xunit

''' <summary>
''' Mobile form definitions kept by the Alvitix management (SELVILOR.Alvitix.Management) in the database.
''' </summary>
Public Class FormManagementTests

    Private Shared Function NewForm(title As String) As Objects.Form
        ' The table name is "T" plus the first 12 hex digits of a new GUID in upper case, so each
        ' form gets its own table; the area is always 1.
        Dim form As New Objects.Form With {.Title = title, .AreaId = 1,
                                           .TableName = "T" & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpper()}
        Management.Form.Create(form)
        Return form
    End Function

    <Fact>
    Public Sub FormIsSavedWithItsSystemFields()
        Dim form As Objects.Form = NewForm("Inspection")

        ' Reading with NoCache skips the cache, so the values come back through storage and not
        ' from the object just created.
        Dim read As Objects.Form = Management.Form.GetInfo(form.Id, CacheType.NoCache)
        Assert.Equal("Inspection", read.Title)
        Assert.Equal(form.GUID, read.GUID)
        Assert.Equal(Defaults.TemplateFile, read.TemplateFile)
        Assert.Equal(form.Id, Management.Form.GetInfobyGUID(form.GUID).Id)

        Dim fields As IEnumerable(Of Objects.FormField) = Management.FormField.List(form.Id)
        ' Create alone adds these five system columns in this order, and each one is a
        ' SystemField.
        Assert.Equal({"ID", "USERID", "ITEMGUID", "PARENTGUID", "ITEMID"}, fields.Select(Function(f) f.ColumnName))
        Assert.All(fields, Sub(f) Assert.IsType(Of SystemField)(f))
    End Sub

    <Fact>
    Public Sub FieldNamesComeFromTitlesAndStayUnique()
        Dim form As Objects.Form = NewForm("Survey")
        Dim age As New TextBoxField With {.FormId = form.Id, .Title = "Age"}
        Dim firstName As New TextBoxField With {.FormId = form.Id, .Title = "First Name"}
        Management.FormField.Create(age, False)
        Management.FormField.Create(firstName, False)

        ' Names come from titles. "Age" gives the name AGE and the column N_AGE, while "First
        ' Name" gives FIRSTNAME and the column FIRST_NAME, with no N_ prefix.
        Assert.Equal("AGE", age.Name)
        Assert.Equal("N_AGE", age.ColumnName)
        Assert.Equal("FIRSTNAME", firstName.Name)
        Assert.Equal("FIRST_NAME", firstName.ColumnName)
        Assert.IsType(Of TextBoxField)(Management.FormField.GetTypedInfo(age.Id))
        ' The name "Age" clashes with the AGE derived above despite the different case, so Create
        ' throws.
        Assert.Throws(Of Exceptions.FieldExistsException)(
            Sub() Management.FormField.Create(New TextBoxField With {.FormId = form.Id, .Name = "Age"}, False))
    End Sub

    <Fact>
    Public Sub FieldKeepsItsDataSettings()
        Dim form As Objects.Form = NewForm("Visit")
        Dim count As New TextBoxField With {.FormId = form.Id, .Title = "Count", .FieldType = Constants.FieldTypeValues.Integer}
        Management.FormField.Create(count, False)

        Dim read As TextBoxField = Management.FormField.GetTypedInfo(count.Id)
        Assert.Equal(Constants.FieldTypeValues.Integer, read.FieldType)
        ' An Integer field created with no size reads back with size 10.
        Assert.Equal(10, read.FieldSize)
        read.FieldSize = 12
        Management.FormField.Update(read, False)
        Dim again As TextBoxField = Management.FormField.GetTypedInfo(count.Id)
        Assert.Equal(12, again.FieldSize)
        ' Update changes the size and leaves a single data field, not a second one.
        Assert.Single(again.DataFields)
    End Sub

    <Fact>
    Public Sub DataSourceIsReadBackAsItsKind()
        Dim form As Objects.Form = NewForm("Orders")
        Dim clients As New ProcedureDS With {.FormId = form.Id, .Title = "Clients", .ProcedureName = "LIST_CLIENTS"}
        clients.Parameters = New List(Of DataSource.Parameter) From {New DataSource.Parameter With {.Name = "CITY", .ExecValue = "%@CITY@%"}}
        Management.DataSource.Create(clients)

        Dim read As ProcedureDS = Assert.IsType(Of ProcedureDS)(Management.DataSource.GetInfo(clients.Id, True))
        Assert.Equal("LIST_CLIENTS", read.ProcedureName)
        ' HasDependency finds CITY when asked in lower case, and not COUNTRY, which no parameter
        ' names.
        Assert.True(read.HasDependency("city"))
        Assert.False(read.HasDependency("COUNTRY"))
    End Sub

End Class
