' Runs the portal access reports and the purge of access records, each over a start and end date.
' Every shared method builds its own DACommand, adds typed parameters by name, and passes the
' command to DAContext, so calls share no state and need no order. The report functions return
' whatever table the procedure produces. On failure they return Nothing instead of throwing, so
' callers must test for Nothing before reading rows. VisitResults is a separate holder for a name,
' an id and a count.
Imports DrataVia.Monitoring
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports System.Data

''' <summary>
''' Access reports and purge over portal access records. Each method calls one stored procedure
''' on the "ValdaRex" connection, and each logs any failure as a Critical event.
''' </summary>
Public Class AccessLogs

    ''' <summary>
    ''' Plain holder with public fields and no logic; until set, the integers stay zero and ItemName
    ''' stays Nothing.
    ''' </summary>
    Public Class VisitResults

        Public ItemName As String
        Public ItemId As Integer
        Public HitCount As Integer

    End Class

    ''' <summary>
    ''' Returns the rows of por_ListPortalAccess for the range; the dates go in as DateTime, so
    ''' their time of day goes along with them.
    ''' </summary>
    Public Shared Function ListPortals(ByVal StartDate As Date, ByVal EndDate As Date) As DataTable

        Try

            ' A new command on every call keeps parameters from one request out of the next.
            Dim objCommand As New DACommand

            objCommand.CommandText = "por_ListPortalAccess"
            objCommand.CommandType = CommandType.StoredProcedure

            ' Each parameter is added and then looked up again by its name to set the value, so
            ' the two name strings must stay identical.
            objCommand.Parameters.Add(New DAParameter("@IN_STARTDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_STARTDATE").Value = StartDate

            objCommand.Parameters.Add(New DAParameter("@IN_ENDDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_ENDDATE").Value = EndDate

            ' The return sits inside Try, so any exception while executing or reading the
            ' procedure reaches the Catch below.
            Return DAContext.ExecuteDataTable("ValdaRex", objCommand, "")

        Catch exc As Exception
            ' exc.ToString() puts the message and stack trace in the event text, and the exception
            ' object is passed as well. Returning Nothing turns every failure into a single null
            ' result for the caller.
            Events.Raise(EventTypes.Critical, "AccessLogs.ListPortals", exc.ToString(), EventCodes.DMAccessLogsError, exc)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same shape as ListPortals, with the portal id added as an Int32 parameter ahead of the dates
    ''' so the procedure can narrow to one portal.
    ''' </summary>
    Public Shared Function TrackPortal(ByVal PortalId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As DataTable

        Try

            Dim objCommand As New DACommand

            objCommand.CommandText = "por_TrackPortalAccess"
            objCommand.CommandType = CommandType.StoredProcedure

            objCommand.Parameters.Add(New DAParameter("@IN_PORTALID", DATypes.Int32))
            objCommand.Parameters("@IN_PORTALID").Value = PortalId

            objCommand.Parameters.Add(New DAParameter("@IN_STARTDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_STARTDATE").Value = StartDate

            objCommand.Parameters.Add(New DAParameter("@IN_ENDDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_ENDDATE").Value = EndDate

            Return DAContext.ExecuteDataTable("ValdaRex", objCommand, "")

        Catch exc As Exception
            Events.Raise(EventTypes.Critical, "AccessLogs.TrackPortal", exc.ToString(), EventCodes.DMAccessLogsError, exc)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Area-level version of ListPortals: same two date parameters, with por_ListAreaAccess as the
    ''' procedure.
    ''' </summary>
    Public Shared Function ListAreas(ByVal StartDate As Date, ByVal EndDate As Date) As DataTable

        Try

            Dim objCommand As New DACommand

            objCommand.CommandText = "por_ListAreaAccess"
            objCommand.CommandType = CommandType.StoredProcedure

            objCommand.Parameters.Add(New DAParameter("@IN_STARTDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_STARTDATE").Value = StartDate

            objCommand.Parameters.Add(New DAParameter("@IN_ENDDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_ENDDATE").Value = EndDate

            Return DAContext.ExecuteDataTable("ValdaRex", objCommand, "")

        Catch exc As Exception
            Events.Raise(EventTypes.Critical, "AccessLogs.ListAreas", exc.ToString(), EventCodes.DMAccessLogsError, exc)
            Return Nothing
        End Try

    End Function

    Public Shared Function TrackArea(ByVal AreaId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As DataTable

        Try

            Dim objCommand As New DACommand

            objCommand.CommandText = "por_TrackAreaAccess"
            objCommand.CommandType = CommandType.StoredProcedure

            objCommand.Parameters.Add(New DAParameter("@IN_AREAID", DATypes.Int32))
            objCommand.Parameters("@IN_AREAID").Value = AreaId

            objCommand.Parameters.Add(New DAParameter("@IN_STARTDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_STARTDATE").Value = StartDate

            objCommand.Parameters.Add(New DAParameter("@IN_ENDDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_ENDDATE").Value = EndDate

            Return DAContext.ExecuteDataTable("ValdaRex", objCommand, "")

        Catch exc As Exception
            Events.Raise(EventTypes.Critical, "AccessLogs.TrackArea", exc.ToString(), EventCodes.DMAccessLogsError, exc)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Menu-level report taking only the date range; failure returns Nothing, like its siblings.
    ''' </summary>
    Public Shared Function ListMenus(ByVal StartDate As Date, ByVal EndDate As Date) As DataTable

        Try

            Dim objCommand As New DACommand

            objCommand.CommandText = "por_ListMenuAccess"
            objCommand.CommandType = CommandType.StoredProcedure

            objCommand.Parameters.Add(New DAParameter("@IN_STARTDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_STARTDATE").Value = StartDate

            objCommand.Parameters.Add(New DAParameter("@IN_ENDDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_ENDDATE").Value = EndDate

            Return DAContext.ExecuteDataTable("ValdaRex", objCommand, "")

        Catch exc As Exception
            Events.Raise(EventTypes.Critical, "AccessLogs.ListMenus", exc.ToString(), EventCodes.DMAccessLogsError, exc)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Page-level report over the date range, built the same way as the other list functions.
    ''' </summary>
    Public Shared Function ListPages(ByVal StartDate As Date, ByVal EndDate As Date) As DataTable

        Try

            Dim objCommand As New DACommand

            objCommand.CommandText = "por_ListPageAccess"
            objCommand.CommandType = CommandType.StoredProcedure

            objCommand.Parameters.Add(New DAParameter("@IN_STARTDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_STARTDATE").Value = StartDate

            objCommand.Parameters.Add(New DAParameter("@IN_ENDDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_ENDDATE").Value = EndDate


            Return DAContext.ExecuteDataTable("ValdaRex", objCommand, "")

        Catch exc As Exception
            Events.Raise(EventTypes.Critical, "AccessLogs.ListPages", exc.ToString(), EventCodes.DMAccessLogsError, exc)
            Return Nothing
        End Try

    End Function

    Public Shared Function TrackPage(ByVal PageId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As DataTable

        Try

            Dim objCommand As New DACommand

            objCommand.CommandText = "por_TrackPageAccess"
            objCommand.CommandType = CommandType.StoredProcedure

            objCommand.Parameters.Add(New DAParameter("@IN_PAGEID", DATypes.Int32))
            objCommand.Parameters("@IN_PAGEID").Value = PageId

            objCommand.Parameters.Add(New DAParameter("@IN_STARTDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_STARTDATE").Value = StartDate

            objCommand.Parameters.Add(New DAParameter("@IN_ENDDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_ENDDATE").Value = EndDate

            Return DAContext.ExecuteDataTable("ValdaRex", objCommand, "")

        Catch exc As Exception
            Events.Raise(EventTypes.Critical, "AccessLogs.TrackPage", exc.ToString(), EventCodes.DMAccessLogsError, exc)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Takes a page id, not a user id: the rows from por_ListUserVisits are limited to that page
    ''' and range.
    ''' </summary>
    Public Shared Function ListUserVisits(ByVal PageId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As DataTable

        Try

            Dim objCommand As New DACommand

            objCommand.CommandText = "por_ListUserVisits"
            objCommand.CommandType = CommandType.StoredProcedure

            objCommand.Parameters.Add(New DAParameter("@IN_PAGEID", DATypes.Int32))
            objCommand.Parameters("@IN_PAGEID").Value = PageId

            objCommand.Parameters.Add(New DAParameter("@IN_STARTDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_STARTDATE").Value = StartDate

            objCommand.Parameters.Add(New DAParameter("@IN_ENDDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_ENDDATE").Value = EndDate

            Return DAContext.ExecuteDataTable("ValdaRex", objCommand, "")

        Catch exc As Exception
            Events.Raise(EventTypes.Critical, "AccessLogs.ListUserVisits", exc.ToString(), EventCodes.DMAccessLogsError, exc)
            Return Nothing
        End Try

    End Function


    Public Shared Function TrackUser(ByVal UserId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As DataTable

        Try

            Dim objCommand As New DACommand

            objCommand.CommandText = "por_TrackUserAccess"
            objCommand.CommandType = CommandType.StoredProcedure

            objCommand.Parameters.Add(New DAParameter("@IN_USERID", DATypes.Int32))
            objCommand.Parameters("@IN_USERID").Value = UserId

            objCommand.Parameters.Add(New DAParameter("@IN_STARTDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_STARTDATE").Value = StartDate

            objCommand.Parameters.Add(New DAParameter("@IN_ENDDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_ENDDATE").Value = EndDate

            Return DAContext.ExecuteDataTable("ValdaRex", objCommand, "")

        Catch exc As Exception
            Events.Raise(EventTypes.Critical, "AccessLogs.TrackUser", exc.ToString(), EventCodes.DMAccessLogsError, exc)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Removes access records between the two dates. As a Sub it returns nothing, so a failure
    ''' shows only through the raised event.
    ''' </summary>
    Public Shared Sub DeleteItems(ByVal StartDate As Date, ByVal EndDate As Date)

        Try

            Dim objCommand As New DACommand

            objCommand.CommandText = "por_DeleteAccessInfo"
            objCommand.CommandType = CommandType.StoredProcedure

            objCommand.Parameters.Add(New DAParameter("@IN_STARTDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_STARTDATE").Value = StartDate

            objCommand.Parameters.Add(New DAParameter("@IN_ENDDATE", DATypes.DateTime))
            objCommand.Parameters("@IN_ENDDATE").Value = EndDate

            ' Any value ExecuteNonQuery returns is discarded.
            DAContext.ExecuteNonQuery("ValdaRex", objCommand, "")

        Catch exc As Exception
            Events.Raise(EventTypes.Critical, "AccessLogs.DeleteItems", exc.ToString(), EventCodes.DMAccessLogsError, exc)
        End Try

    End Sub

End Class
