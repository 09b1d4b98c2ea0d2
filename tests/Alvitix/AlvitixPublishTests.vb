Imports System.IO
Imports SELVILOR.Alvitix
Imports SELVILOR.Alvitix.Objects
Imports DrataVia.Library.CacheManagement
Imports Xunit

''' <summary>
''' Publishing a mobile form (SELVILOR.Alvitix.Engine): its table is created in the database from the DDL templates, its
''' classes are generated from the code templates, compiled (VBCodeProvider, through the vbnc stand-in
''' in stubs/vbnc) and loaded by name, and a record is filled through them.
''' </summary>
Public Class AlvitixPublishTests
    Inherits UsersTest

    ''' <summary>Mono's VBCodeProvider runs "vbnc" from PATH: the stand-in in stubs/vbnc.</summary>
    Friend Shared Sub UseVbnc()
        Dim vbnc As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "stubs", "vbnc"))
        Dim pathValue As String = Environment.GetEnvironmentVariable("PATH")
        If Directory.Exists(vbnc) AndAlso Not pathValue.Contains(vbnc) Then
            Environment.SetEnvironmentVariable("PATH", vbnc & Path.PathSeparator & pathValue)
        End If
    End Sub

    Private Shared Function NewForm(title As String, ParamArray fieldTitles As String()) As Objects.Form
        Dim form As New Objects.Form With {.Title = title, .AreaId = 1,
                                           .TableName = "T" & Guid.NewGuid().ToString("N").Substring(0, 12).ToUpper()}
        Management.Form.Create(form)
        For Each fieldTitle As String In fieldTitles
            Management.FormField.Create(New TextBoxField With {.FormId = form.Id, .Title = fieldTitle, .FieldSize = 50}, False)
        Next
        Return form
    End Function

    ''' <summary>
    ''' The form's table with its columns (the system ones and N_NAME), and the source of its classes,
    ''' which the publish keeps with its snapshot, every placeholder of the templates filled.
    ''' </summary>
    <Fact>
    Public Sub PublishCreatesTheTableAndGeneratesTheClasses()
        UseVbnc()
        Dim form As Objects.Form = NewForm("Visit", "Name")
        Assert.Equal($"The table {form.TableName} will be created.", Engine.DatabaseCreation.PrepareCreation(form.Id).Single.Message)

        SELVILOR.Alvitix.Engine.Publish.PublishForm(form.Id, 1)

        Assert.True(Engine.DatabaseCreation.TableExists(form.TableName))
        Dim columns As List(Of String) = DrataVia.DataAccess.DAContext.GetSchemaInfo(Constants.AlvitixDBName, form.TableName).Select(Function(c) c.ColumnName.ToUpper).ToList
        Assert.Equal({"ID", "USERID", "ITEMGUID", "PARENTGUID", "ITEMID", "N_NAME"}.OrderBy(Function(c) c), columns.OrderBy(Function(c) c))
        Dim publishId As Integer = Management.PublishedForm.GetLastPublishedConfigId(form.Id)
        Dim source As String = Management.PublishedForm.GetInfo(publishId).Source
        Dim className As String = Management.Tools.GetClassName(form.Id)
        Assert.Contains($"Public Class {className}", source)
        Assert.Contains("Namespace Alvitix.Dynamic.Management", source)
        Assert.Contains($"Return {publishId}", source)
        Assert.DoesNotContain("%%", source)
    End Sub

    ''' <summary>A field marked for deletion before the first publish gets no column in the new table.</summary>
    <Fact>
    Public Sub NewTableLeavesOutAFieldMarkedForDeletion()
        UseVbnc()
        Dim form As Objects.Form = NewForm("Trip", "Name")
        Management.FormField.Create(New TextBoxField With {.FormId = form.Id, .Title = "Old", .FieldSize = 50, .Delete = True}, False)

        SELVILOR.Alvitix.Engine.Publish.PublishForm(form.Id, 1)

        Dim columns As List(Of String) = DrataVia.DataAccess.DAContext.GetSchemaInfo(Constants.AlvitixDBName, form.TableName).Select(Function(c) c.ColumnName.ToUpper).ToList
        Assert.Contains("N_NAME", columns)
        Assert.DoesNotContain("N_OLD", columns)
    End Sub

    ''' <summary>
    ''' The compiled classes are found by name and a record is filled from values. (Saving it goes through Entity
    ''' Framework 6, the generated manager being a DbContext, which has no provider for MariaDB here, as the README
    ''' says: the record is not saved.)
    ''' </summary>
    <Fact>
    Public Sub PublishedFormFillsARecord()
        UseVbnc()
        Dim form As Objects.Form = NewForm("Order", "Client")
        SELVILOR.Alvitix.Engine.Publish.PublishForm(form.Id, 1)

        Assert.NotNull(Management.Form.GetInfo(form.Id, CacheType.NoCache).PublishDate)
        Dim formEngine As IAlvitixEngine = Services.Execution.GetExecEngine(form.Id)
        Assert.True(formEngine.IsLoaded)
        Assert.IsAssignableFrom(Of SELVILOR.Alvitix.Engine.AlvitixForm)(SELVILOR.Alvitix.Engine.AlvitixForm.LoadForm(form.Id))
        Dim fields As IEnumerable(Of Objects.FormField) = formEngine.GetFormFields()
        Dim item As DBBaseObject = formEngine.GetObject(0, fields, New Dictionary(Of String, Object) From {{"CLIENT", "Ana"}})
        Assert.Equal("Ana", formEngine.GetValue(item, "CLIENT"))
        Assert.Contains("<CLIENT>Ana</CLIENT>", formEngine.GetXMLData(item))
    End Sub

    ''' <summary>
    ''' A table that holds data is altered, not created again: a field added since the first publish
    ''' becomes a new column, the row stays, and the classes of the new publish are loaded.
    ''' </summary>
    <Fact>
    Public Sub RepublishAddsTheNewColumnToATableThatHoldsData()
        UseVbnc()
        Dim form As Objects.Form = NewForm("Stock", "Name")
        SELVILOR.Alvitix.Engine.Publish.PublishForm(form.Id, 1)
        Dim row As New DrataVia.DataAccess.Controls.DACommand($"INSERT INTO {form.TableName} (USERID, ITEMGUID) VALUES (@USERID, @ITEMGUID)")
        row.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("USERID", 1, DrataVia.DataAccess.Controls.DATypes.Int32))
        row.Parameters.Add(New DrataVia.DataAccess.Controls.DAParameter("ITEMGUID", Guid.NewGuid().ToString(), DrataVia.DataAccess.Controls.DATypes.Varchar))
        DrataVia.DataAccess.DAContext.ExecuteNonQuery(Constants.AlvitixDBName, row, String.Empty)
        Management.FormField.Create(New TextBoxField With {.FormId = form.Id, .Title = "Shelf", .FieldSize = 20}, False)

        Assert.Equal({"The table " & form.TableName & " exists and holds data; it will be altered.", "The column N_SHELF will be added."},
                     Engine.DatabaseCreation.PrepareCreation(form.Id).Select(Function(m) m.Message))
        SELVILOR.Alvitix.Engine.Publish.PublishForm(form.Id, 1)

        Dim shelf As DrataVia.DataAccess.DAContext.DataField = DrataVia.DataAccess.DAContext.GetSchemaInfo(Constants.AlvitixDBName, form.TableName).Single(Function(c) c.ColumnName.ToUpper = "N_SHELF")
        Assert.Equal(20, shelf.ColumnSize)
        Assert.True(DrataVia.DataAccess.DAContext.TableHasContent(Constants.AlvitixDBName, form.TableName))
    End Sub

    ''' <summary>
    ''' A title with quotes (Say "hi") is written into the generated classes as a whole string literal, so the
    ''' form still compiles and loads.
    ''' </summary>
    <Fact>
    Public Sub TitleWithQuotesStillCompiles()
        UseVbnc()
        Dim form As Objects.Form = NewForm("Quotes")
        Management.FormField.Create(New TextBoxField With {.FormId = form.Id, .Name = "Remark", .Title = "Say ""hi""", .FieldSize = 50}, False)

        SELVILOR.Alvitix.Engine.Publish.PublishForm(form.Id, 1)

        Assert.True(Services.Execution.GetExecEngine(form.Id).IsLoaded)
        Dim source As String = Management.PublishedForm.GetInfo(Management.PublishedForm.GetLastPublishedConfigId(form.Id)).Source
        Assert.Contains(".Title = ""Say """"hi""""""", source)
    End Sub

    ''' <summary>
    ''' A date range left empty ({"value":""}) leaves the date unset; it does not become 1 January of the year 1.
    ''' </summary>
    <Fact>
    Public Sub EmptyDateRangeLeavesTheDateUnset()
        UseVbnc()
        Dim form As Objects.Form = NewForm("Visits")
        Management.FormField.Create(New DateTimeField With {.FormId = form.Id, .Title = "Visit", .DateMode = DateTimeField.DateType.DateTimeRange}, False)
        SELVILOR.Alvitix.Engine.Publish.PublishForm(form.Id, 1)

        Dim formEngine As IAlvitixEngine = Services.Execution.GetExecEngine(form.Id)
        Dim item As DBBaseObject = formEngine.GetObject(0, formEngine.GetFormFields(),
                                                       New Dictionary(Of String, Object) From {{"VISIT", Newtonsoft.Json.Linq.JObject.Parse("{""value"":""""}")}})
        Assert.Null(formEngine.GetValue(item, "VISIT"))
    End Sub

End Class
