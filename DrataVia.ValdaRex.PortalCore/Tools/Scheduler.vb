' Swaps scheduled portal pages once the configured interval since the last run has passed.
' ExecuteScheduler reads an "hours:minutes" interval, falling back to "00:05" when it is
' malformed, and calls RunSchedule when no earlier run is recorded or the interval has elapsed.
' RunSchedule gives each incoming page the outgoing page's alias and home-page role, renames the
' outgoing page, deletes the entry and records the run time.
Option Strict Off
Option Explicit On

Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects

Namespace Tools
    Public Class Scheduler
        Public Shared Sub ExecuteScheduler()
            If Management.Settings.AppSettings.LastScheduleExecution = Nothing Then
                RunSchedule()
            Else
                Dim IntervalStr As String
                Dim Interval(0) As String
                Dim ScheduleDate As DateTime

                IntervalStr = Library.Settings.GetSetting("ValdaRex.SchedulerInterval", "00:05")
                If IntervalStr.Length > 5 Then
                    IntervalStr = "00:05"
                End If
                If IntervalStr.IndexOf(":") = -1 Then
                    IntervalStr = "00:05"
                End If
                Interval = IntervalStr.Split(":")
                ' The interval must split into exactly two numeric parts, so "0:5:1" or "a:05"
                ' reverts to the default.
                If UBound(Interval) <> 1 Then
                    IntervalStr = "00:05"
                Else
                    If IsNumeric(Interval(0)) = False Or IsNumeric(Interval(1)) = False Then
                        IntervalStr = "00:05"
                    End If
                End If
                Interval = IntervalStr.Split(":")
                ' With Option Strict Off the string parts convert to numbers implicitly: a last
                ' run at 10:00 with "01:30" gives 11:30.
                ScheduleDate = Management.Settings.AppSettings.LastScheduleExecution.AddHours(Interval(0)).AddMinutes(Interval(1))
                If Now >= ScheduleDate Then RunSchedule()
            End If

        End Sub
        Public Shared Sub RunSchedule()
            Dim PagesArray As List(Of PageSchedule)
            Dim PageOut As ValueObjects.PortalPage
            Dim PageIn As ValueObjects.PortalPage
            Dim AppSetting As ValueObjects.Settings
            Dim i As Short
            Dim NewHomePageId As Integer

            ' Only entries dated within the past ten days up to now are processed.
            PagesArray = Schedule.List(Now.AddDays(-10), Now)

            NewHomePageId = 0
            For i = 0 To PagesArray.Count - 1
                PageOut = Management.PortalPage.GetInfo(PagesArray(i).PageOutId)
                PageIn = Management.PortalPage.GetInfo(PagesArray(i).PageInId)
                ' The alias is copied before the outgoing page's alias is changed below.
                PageIn.Alias = PageOut.Alias
                If PageOut.IsHomePage Then
                    PageIn.Area.HomePageId = PageIn.Id
                    Management.Area.Update(PageIn.Area, False)
                    ' Area 1's new home page also becomes the application-wide HomePageId.
                    If PageIn.Area.Id = 1 Then NewHomePageId = PageIn.Id
                End If

                ' Cutting the alias to 68 characters and appending "@" plus a twelve-digit
                ' timestamp keeps it at most 81 characters.
                If PageOut.Alias.Length > 68 Then PageOut.Alias = PageOut.Alias.Substring(0, 68)
                PageOut.Alias = PageOut.Alias & "@" & Now.ToString("yyyyMMddHHmm")
                Management.PortalPage.Update(PageOut, False)
                Management.PortalPage.Update(PageIn, False)

                ' Deleting the entry keeps the swap from being applied again on a later run.
                Schedule.Delete(PagesArray(i).Id)
            Next

            AppSetting = Management.Settings.AppSettings
            AppSetting.LastScheduleExecution = Now
            If NewHomePageId <> 0 Then AppSetting.HomePageId = NewHomePageId
            Management.Settings.AppSettings = AppSetting
        End Sub

    End Class

End Namespace
