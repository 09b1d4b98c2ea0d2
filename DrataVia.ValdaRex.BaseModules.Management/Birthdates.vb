' Builds birthday lists through the data mapper. A date filter is picked by list mode and
' optionally narrowed by department name, then queried with the server-static cache. The results
' can be narrowed in memory by role membership and are sorted by SortField. GetFirstWeekDay
' supplies the week start for the current-week mode. Any exception is raised as a monitoring
' event, and an empty list is returned.
Imports System.Collections.Generic
Imports DrataVia.AccessManagement
Imports DrataVia.DataMapper
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.BaseModules.ValueObjects.Constants
Imports FilterOperators = DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType

Public Class Birthdates
    Public Shared Function List(ListMode As ValueObjects.Constants.ListMode, Optional FilterArea As String = Nothing, Optional FilterRole As Integer = 0) As IEnumerable(Of ValueObjects.Birthdates)
        Try
            Dim incrementsFilter As DataMapper.DMPAttributes.FilterItem = Nothing

            ' A list mode other than these three leaves incrementsFilter as Nothing, so no date
            ' condition is built.
            Select Case ListMode
                Case ValueObjects.Constants.ListMode.Today
                    incrementsFilter = Filter.CreateFilter(Expressions.CreateFilter("Day", FilterOperators.Equal, Now.Day))
                    incrementsFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Month", FilterOperators.Equal, Now.Month)))

                Case ValueObjects.Constants.ListMode.CurrentMonth
                    incrementsFilter = Filter.CreateFilter(Expressions.CreateFilter("Month", FilterOperators.Equal, Now.Month))

                Case ValueObjects.Constants.ListMode.CurrentWeek
                    Dim startDate As Date = GetFirstWeekDay(Date.Today)
                    ' The week runs from Sunday 00:00:00 to the last second of the following
                    ' Saturday. For example, Sunday the 8th gives an end of Saturday the 14th at
                    ' 23:59:59.
                    Dim EndDate As Date = startDate.AddDays(7).AddSeconds(-1)

                    ' If the week stays inside one month, the filter is the month plus a day
                    ' range, e.g. Month = 3 and Day from 8 to 14.
                    If startDate.Month = EndDate.Month Then
                        incrementsFilter = Filter.CreateFilter(Expressions.CreateFilter("Month", FilterOperators.Equal, startDate.Month))
                        incrementsFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateRangeFilter("Day", startDate.Day, EndDate.Day)))
                    Else
                        ' If the week spans two months, the filter is (first month and Day >=
                        ' start day) OR (second month and Day <= end day). For example, 29 June to
                        ' 5 July gives (Month 6, Day >= 29) OR (Month 7, Day <= 5).
                        Dim firstFilter = Filter.CreateFilter(Expressions.CreateFilter("Month", FilterOperators.Equal, startDate.Month))
                        firstFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Day", FilterOperators.GreaterThanEqual, startDate.Day)))

                        Dim secondFilter = Filter.CreateFilter(Expressions.CreateFilter("Month", FilterOperators.Equal, EndDate.Month))
                        secondFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("Day", FilterOperators.LessThanEqual, EndDate.Day)))

                        ' This Month = 0 clause is the root that the two month/day clauses are
                        ' OR'ed onto.
                        Dim yeanCrossingFilter = Filter.CreateFilter(Expressions.CreateFilter("Month", FilterOperators.Equal, 0))
                        yeanCrossingFilter.OrFilter.Add(firstFilter)
                        yeanCrossingFilter.OrFilter.Add(secondFilter)

                        ' Min and Max keep the range ordered across a year change. For the week of
                        ' 28 December to 3 January, the outer range is months 1 to 12, and the OR
                        ' group then picks the right days.
                        incrementsFilter = Filter.CreateFilter(Expressions.CreateRangeFilter("Month", Math.Min(startDate.Month, EndDate.Month), Math.Max(startDate.Month, EndDate.Month)))
                        incrementsFilter.AndFilter.Add(yeanCrossingFilter)
                    End If

            End Select

            If Not String.IsNullOrWhiteSpace(FilterArea) Then
                incrementsFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter("DepartmentName", FilterOperators.Like, FilterArea)))
            End If

            Dim returnValue = DBContext.ListItems(Of ValueObjects.Birthdates)(Nothing, incrementsFilter, Nothing, 0, 0, Nothing, True, CacheType.StaticServer)

            ' Role filtering runs in memory after the query, with one Security.IsUserInRoles check
            ' per returned user.
            If FilterRole > 0 Then
                returnValue = returnValue.Where(Function(f) Security.IsUserInRoles(f.UserId.ToString(), FilterRole.ToString())).Select(Function(f) f)
            End If
            Return returnValue.Select(Function(f) f).OrderBy(Function(f) f.SortField)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Error, "Aniversariantes.Management.List", ex.ToString(), EventCodes.ExceptionError)
            Return New List(Of ValueObjects.Birthdates)
        End Try
    End Function

    ''' <summary>
    ''' DayOfWeek counts Sunday as 0, so subtracting it gives the preceding Sunday, e.g. Wednesday
    ''' (3) minus 3 days. A Sunday returns itself.
    ''' </summary>
    Private Shared Function GetFirstWeekDay(myDate As Date) As Date
        Return myDate.AddDays(-myDate.DayOfWeek)
    End Function
End Class
