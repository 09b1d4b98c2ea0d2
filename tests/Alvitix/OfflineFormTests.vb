' Tests the offline copies of workflow forms that a step hands to users for one item.
' NewOfflineForm creates the form record and then links each given user to it. The tests read the
' copies back through GetInfo and through List, filtered by user, form and item. The second test
' captures Trace output to check what ExecOfflineSync reports for a negative id.
Imports SELVILOR.Alvitix.Lorvavex
Imports Xunit

''' <summary>
''' Offline mobile forms of the workflow (SELVILOR.Alvitix.Lorvavex): the forms a workflow step hands out to users for an
''' item, kept in db/75_alvitix_ui.sql.
''' </summary>
Public Class OfflineFormTests

    ''' <summary>
    ''' ActivityId 1 and ProcessId 3 are fixed on every form. The alias is "F" plus the form id, so
    ''' 123456 gives "F123456". Users are linked only after Create, because each link needs the Id
    ''' that Create leaves on the object.
    ''' </summary>
    Private Shared Function NewOfflineForm(formId As Integer, itemId As Integer, title As String, ParamArray userIds As Integer()) As Objects.OfflineForm
        Dim offline As New Objects.OfflineForm With {.ActivityId = 1, .FormId = formId, .FormAlias = "F" & formId, .ItemWorkflowId = itemId, .Title = title, .ProcessId = 3}
        Management.OfflineForm.Create(offline)
        For Each userId As Integer In userIds
            Management.OfflineFormUser.Create(New Objects.OfflineFormUser With {.OfflineFormId = offline.Id, .UserId = userId})
        Next
        Return offline
    End Function

    <Fact>
    Public Sub AnItemKeepsOneOfflineCopyOfAFormAndItsUsersFindIt()
        Dim formId As Integer = New Random().Next(100000, Integer.MaxValue)
        Dim itemId As Integer = New Random().Next(100000, Integer.MaxValue)
        Dim userId As Integer = New Random().Next(100000, Integer.MaxValue)

        Dim first As Objects.OfflineForm = NewOfflineForm(formId, itemId, "First", userId)
        Dim second As Objects.OfflineForm = NewOfflineForm(formId, itemId, "Second", userId)

        ' A second copy for the same form and item makes the first one unreadable, so an item
        ' keeps only one copy of a form.
        Assert.Null(Management.OfflineForm.GetInfo(first.Id))
        Assert.Equal({second.Id}, Management.OfflineForm.List(0, Nothing, formId, itemId).Select(Function(f) f.Id))
        ' Listing by user alone must include the copy linked to that user, with its title and
        ' process id intact.
        Dim mine As Objects.OfflineForm = Management.OfflineForm.List(userId).Single(Function(f) f.Id = second.Id)
        Assert.Equal("Second", mine.Title)
        Assert.Equal(3, mine.ProcessId)
        ' Another user id finds nothing for the same form.
        Assert.Empty(Management.OfflineForm.List(userId + 1, Nothing, formId))

        Management.OfflineForm.Delete(second.Id)
        Assert.Empty(Management.OfflineForm.List(0, Nothing, formId, itemId))
    End Sub

    <Fact>
    Public Sub SyncOfAnOfflineFormAlreadyProcessedIsSkipped()
        Dim offlineId As Integer = -New Random().Next(1000, Integer.MaxValue)
        Dim writer As New IO.StringWriter()
        Dim listener As New Diagnostics.TextWriterTraceListener(writer)
        ' The listener captures Trace output into the writer. It is flushed before the writer is
        ' read, and it is removed in Finally so that later tests do not write into it.
        Diagnostics.Trace.Listeners.Add(listener)
        Try
            Services.LorvavexForm.ExecOfflineSync(offlineId, New Newtonsoft.Json.Linq.JObject)
            listener.Flush()
        Finally
            Diagnostics.Trace.Listeners.Remove(listener)
        End Try
        Assert.Contains($"Item already processed. Execution Skipped : Id:{offlineId}", writer.ToString())
    End Sub

End Class
