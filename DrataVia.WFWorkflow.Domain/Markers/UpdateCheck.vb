' Decides which markers and report filter fields of a configuration need their cached values
' refreshed, then triggers refreshes or resets for them. Marker fields are those whose identifier
' starts with "MKR", reduced to distinct marker names through MarkerListTools.GetMarkerName.
' UpdateValues and ClearCacheValues both end by calling UpdateReportFilters, which refreshes the
' distinct values of select-type non-marker fields. A refresh runs when online update is on
' (globally or per marker), or when the shared NeedsUpdate/NeedsValueUpdate checks find the time
' window open and the minimum interval elapsed. The configuration given to the constructor is the
' only instance state, and every instance method reads its Campos.
Option Strict On
Option Explicit On
Imports DrataVia.WFWorkflow.Domain.Markers
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.WFWorkflow.Objects.MarkerList

Namespace Markers
    Public Class UpdateCheck

        ''' <summary>
        ''' Set once in the constructor and never replaced; every instance method reads Campos from
        ''' it, so it must not be Nothing.
        ''' </summary>
        Private configuration As MarkerList.Configuracao

        Public Sub New(ByVal markerConfig As Configuracao)
            configuration = markerConfig
        End Sub

        ''' <summary>
        ''' True as soon as any distinct marker name is online-updated, because Any stops at the
        ''' first match; with no "MKR" fields it is False even when global online markers are
        ''' enabled.
        ''' </summary>
        Public Function HasOnlineUpdate() As Boolean
            Return configuration.Campos.Where(
                Function(m) m.Identificador.StartsWith("MKR")
            ).Select(
                Function(m) MarkerListTools.GetMarkerName(m.Identificador)
            ).Distinct.Where(
                Function(m) IsMarkerOnlineUpdated(m)
            ).Select(Function(m) m).Any
        End Function

        ''' <summary>
        ''' A marker is refreshed when it is online-updated, or else only when NeedsUpdate allows
        ''' it; checkWindow is not used for markers and only reaches the report filter step.
        ''' </summary>
        Public Sub UpdateValues(runAsync As Boolean, checkWindow As Boolean)
            Dim markers = configuration.Campos.Where(
                Function(m) m.Identificador.StartsWith("MKR")
            ).Select(
                Function(m) MarkerListTools.GetMarkerName(m.Identificador)
            ).Distinct
            For Each marker In markers.Select(Function(m) m)
                If Not IsMarkerOnlineUpdated(marker) Then
                    If Not NeedsUpdate(marker) Then
                        Continue For
                    End If
                End If
                MarkersUpdate.UpdateMarkerValues(marker, runAsync)
            Next
            UpdateReportFilters(checkWindow)
        End Sub

        ''' <summary>
        ''' The result is a deferred query that is re-run on each enumeration, and it may hold
        ''' repeated identifiers.
        ''' </summary>
        Public Function GetReportFilters() As IEnumerable(Of CampoListagem)
            Return configuration.Campos.Where(
                Function(c) Not c.Identificador.StartsWith("MKR") AndAlso
                (c.Busca = TipoBusca.SelectOptional OrElse c.Busca = TipoBusca.SelectMandatory)
            )
        End Function

        ''' <summary>
        ''' Resets every distinct marker with no window or interval check, then updates report
        ''' filters with the window check off, so only the minimum interval gates them.
        ''' </summary>
        Public Sub ClearCacheValues()
            Dim markers = configuration.Campos.Where(
                Function(m) m.Identificador.StartsWith("MKR")
            ).Select(
                Function(m) MarkerListTools.GetMarkerName(m.Identificador)
            ).Distinct
            For Each marker In markers.Select(
                Function(m) m
            ).Distinct()
                MarkersUpdate.ResetMarkerValues(marker)
            Next
            UpdateReportFilters(False)
        End Sub

        Private Sub UpdateReportFilters(checkwindow As Boolean)
            Dim reportfilter = GetReportFilters()
            If reportfilter IsNot Nothing Then
                Dim filters As New List(Of String)
                ' The filters list makes each identifier update at most once per call, even if
                ' several fields share it.
                For Each Report As CampoListagem In reportfilter
                    If Not filters.Contains(Report.Identificador) Then
                        filters.Add(Report.Identificador)
                        ' HasOnlineUpdate is re-evaluated for each new identifier; when any marker
                        ' is online, every report filter is refreshed without checking window or
                        ' interval.
                        If Not HasOnlineUpdate() Then
                            If Not NeedsValueUpdate(Report.Identificador, checkwindow) Then
                                Continue For
                            End If
                        End If
                        Values.UpdateDistinctValues(Report.Identificador)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' The global setting overrides per-marker config; a marker with no update config counts as
        ''' not online.
        ''' </summary>
        Public Function IsMarkerOnlineUpdated(markerName As String) As Boolean
            If Settings.HasGlobalOnlineMarkers Then
                Return True
            End If
            Dim updateconfig = MarkersUpdate.GetUpdateConfig.GetConfig(markerName)
            If updateconfig Is Nothing Then
                Return False
            End If
            Return updateconfig.OnlineUpdate
        End Function

        ''' <summary>
        ''' Skips the window check when checkwindow is False. The interval comes from
        ''' MinValueUpdateInterval, falling back to MinUpdateInterval, and an explicit lastUpdated
        ''' takes precedence over the stored filter execution record.
        ''' </summary>
        Public Shared Function NeedsValueUpdate(identifier As String, checkwindow As Boolean,
                                                Optional lastUpdated As DateTime? = Nothing) As Boolean
            If checkwindow Then
                Dim WindowStart = Settings.MarkerUpdateWindowStart
                Dim WindowEnd = Settings.MarkerUpdateWindowEnd
                Dim WindowStartTime = Today.Add(WindowStart)
                Dim WindowEndTime As DateTime
                ' A start later than the end means the window crosses midnight. For example, 22:00
                ' to 06:00 runs from 22:00 on one day to 06:00 on the next.
                If WindowStart > WindowEnd Then
                    ' For example, with a 22:00 to 06:00 window at 03:00, the window runs from
                    ' yesterday 22:00 to today 06:00, so the check passes; at 12:00 it starts
                    ' today at 22:00, so it returns False.
                    If Now.TimeOfDay <= WindowEnd Then
                        WindowStartTime = Today.AddDays(-1).Add(WindowStart)
                        WindowEndTime = Today.Add(WindowEnd)
                    Else
                        WindowEndTime = Today.AddDays(1).Add(WindowEnd)
                    End If
                Else
                    WindowEndTime = Today.Add(WindowEnd)
                End If
                ' Both boundaries are inclusive, so a time exactly at the start or end counts as
                ' inside the window.
                If Now() < WindowStartTime OrElse Now() > WindowEndTime Then
                    Return False
                End If
            End If
            Dim MinInterval As TimeSpan? = Settings.MinValueUpdateInterval
            If MinInterval Is Nothing Then MinInterval = Settings.MinUpdateInterval
            Dim MinUpdate = Now.Subtract(MinInterval.Value)
            If lastUpdated Is Nothing OrElse lastUpdated Is Nothing Then
                Dim exec = Values.GetFilterExec(identifier)
                If exec IsNot Nothing Then lastUpdated = exec.LastUpdated
            End If
            ' With no timestamp from the argument or the execution record, the value is treated as
            ' never updated and needs an update.
            If lastUpdated Is Nothing OrElse lastUpdated Is Nothing Then
                Return True
            End If
            ' With a 1 hour interval at 10:00, MinUpdate is 09:00, so a last update at 09:00 is
            ' due and one at 09:30 is not.
            Return lastUpdated.Value <= MinUpdate
        End Function

        ''' <summary>
        ''' Per-marker config overrides the global interval, window start and window end separately,
        ''' so a marker may set only some of them.
        ''' </summary>
        Public Shared Function NeedsUpdate(markerName As String, Optional lastUpdated As DateTime? = Nothing) As Boolean
            Dim updateconfig = MarkersUpdate.GetUpdateConfig
            Dim WindowStart = Settings.MarkerUpdateWindowStart
            Dim WindowEnd = Settings.MarkerUpdateWindowEnd
            Dim MinInterval = Settings.MinUpdateInterval
            Dim onlineupdate = False
            If updateconfig IsNot Nothing Then
                Dim markerupdateconfig = updateconfig.GetConfig(markerName)
                If markerupdateconfig IsNot Nothing Then
                    onlineupdate = markerupdateconfig.OnlineUpdate
                    If markerupdateconfig.UpdateTimespan IsNot Nothing Then
                        If markerupdateconfig.UpdateTimespan IsNot Nothing Then
                            MinInterval = CType(markerupdateconfig.UpdateTimespan, TimeSpan)
                        End If
                    End If
                    If markerupdateconfig.UpdateWindowStart IsNot Nothing Then
                        If markerupdateconfig.UpdateWindowStart IsNot Nothing Then
                            WindowStart = CType(markerupdateconfig.UpdateWindowStart, TimeSpan)
                        End If
                    End If
                    If markerupdateconfig.UpdateWindowEnd IsNot Nothing Then
                        If markerupdateconfig.UpdateWindowEnd IsNot Nothing Then
                            WindowEnd = CType(markerupdateconfig.UpdateWindowEnd, TimeSpan)
                        End If
                    End If
                End If
            End If
            ' Online markers skip the window check but are still held to the minimum interval
            ' below.
            If Not onlineupdate Then
                Dim WindowStartTime = Today.Add(WindowStart)
                Dim WindowEndTime As DateTime
                If WindowStart > WindowEnd Then
                    If Now.TimeOfDay <= WindowEnd Then
                        WindowStartTime = Today.AddDays(-1).Add(WindowStart)
                        WindowEndTime = Today.Add(WindowEnd)
                    Else
                        WindowEndTime = Today.AddDays(1).Add(WindowEnd)
                    End If
                Else
                    WindowEndTime = Today.Add(WindowEnd)
                End If
                If Now() < WindowStartTime OrElse Now() > WindowEndTime Then
                    Return False
                End If
            End If
            Dim MinUpdate = Now.Subtract(MinInterval)
            If lastUpdated Is Nothing OrElse lastUpdated Is Nothing Then
                ' Markers read their last update time from the marker execution record, while
                ' report filters read it from the filter execution record.
                Dim exec = Values.GetMarkerExec(markerName)
                If exec IsNot Nothing Then lastUpdated = exec.LastUpdated
            End If
            If lastUpdated Is Nothing OrElse lastUpdated Is Nothing Then
                Return True
            End If
            Return lastUpdated.Value <= MinUpdate
        End Function

    End Class

End Namespace
