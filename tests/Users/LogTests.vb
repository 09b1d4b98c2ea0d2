' Writes log entries through the log API and checks that listing, purging and deleting by day and
' category find the right ones. Each test gives its entries a fresh category from NewLogin, so
' lists and deletes filtered by that category see only that test's rows even when the table holds
' others.
Imports DrataVia.Logs
Imports DrataVia.Objects
Imports Xunit

''' <summary>
''' Log entries (WFLOG_LOGMESSAGE) written, listed and purged through DrataVia.Logs.Log.
''' </summary>
Public Class LogTests
    Inherits UsersTest

    ''' <summary>
    ''' Only the category and time stamp vary; the other fields get fixed values so AddLog receives
    ''' a complete entry.
    ''' </summary>
    Private Shared Function NewEntry(category As String, stamp As Date) As LogMessage
        Return New LogMessage With {.EventCategory = category, .EventTimeStamp = stamp, .EventMessage = "message of " & category,
                                    .EventType = 11, .EventCode = 111000, .UserName = "tester", .Url = "/", .UserAddress = "127.0.0.1",
                                    .UserAuthType = "Forms", .ServerName = "localhost"}
    End Function

    <Fact>
    Public Sub WriteListAndPurgeLogEntries()
        Dim category As String = NewLogin("cat")
        Dim recentId As Integer = Log.AddLog(NewEntry(category, Now))
        ' Stamped DaysToKeep + 3 days back, outside the window PurgeOutdatedLogs keeps; with
        ' DaysToKeep at 30 the entry would be 33 days old.
        Dim oldId As Integer = Log.AddLog(NewEntry(category, Now.AddDays(-(Log.DaysToKeep + 3))))
        Assert.True(recentId > 0)
        Assert.True(oldId > 0)

        ' Without a start date the list holds only the recent entry, as Assert.Single checks; a
        ' start date a year back takes in the old one too, giving 2.
        Dim todays As List(Of LogMessage) = Log.ListLogMessages(Category:=category).ToList()
        Assert.Single(todays)
        Assert.Equal(recentId, todays(0).Id)
        Assert.Equal("message of " & category, todays(0).EventMessage)
        Assert.Equal(2, Log.ListLogMessages(Category:=category, StartDate:=Now.AddYears(-1)).Count())
        Assert.Contains(category, Log.ListLogCategories(category).Cast(Of String)())

        Log.PurgeOutdatedLogs()

        Assert.Null(Log.GetLog(oldId))
        Assert.NotNull(Log.GetLog(recentId))
    End Sub

    <Fact>
    Public Sub DeleteByDayAndCategory()
        Dim category As String = NewLogin("del")
        Dim otherCategory As String = NewLogin("keep")
        Dim id As Integer = Log.AddLog(NewEntry(category, Now))
        Dim otherId As Integer = Log.AddLog(NewEntry(otherCategory, Now))

        ' DeleteLog returns how many rows it removed: 1, this category's entry of today, while the
        ' other category's entry of the same day stays.
        Assert.Equal(1, Log.DeleteLog(Today, Today, category))
        Assert.Null(Log.GetLog(id))
        Assert.NotNull(Log.GetLog(otherId))
    End Sub

    <Fact>
    Public Sub DeleteByCategoryAloneTakesEveryDay()
        Dim category As String = NewLogin("cat")
        Dim id As Integer = Log.AddLog(NewEntry(category, Now.AddDays(-3)))

        ' With no days given the delete is not limited to today, so the entry from three days back
        ' goes too.
        Assert.Equal(1, Log.DeleteLog(category:=category))
        Assert.Null(Log.GetLog(id))
    End Sub

End Class
