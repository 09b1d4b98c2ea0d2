' Builds tooltip text with one "name: last updated" line per configured marker. Fields are sorted
' by marker name and looked up through Values.GetMarkerExec, skipping any with no result.
' GetCacheDate separately replaces an unset date with the current time.
Imports System
Imports System.Text
Imports DrataVia.WFWorkflow.Objects
Namespace Markers
Public Class UpdatedCacheDates
    Private Property Name As String
    Private Property UpdateDate As DateTimeOffset
    Private Sub New(ByVal nameValue As String, ByVal updateDateValue As DateTimeOffset)
        Name = nameValue
        UpdateDate = updateDateValue
    End Sub
    Public Shared Function GetCacheDate(ByVal [date] As DateTimeOffset) As DateTimeOffset
        ' MinValue counts as unset and becomes the current local time; any other date is returned
        ' unchanged.
        If [date] = [DateTimeOffset].MinValue Then [date] = DateTime.Now
        Return [date]
    End Function

    Public Shared Function GetToolTip(ByVal markerConfig As MarkerList.Configuracao) As String
        ' Duplicate marker names are kept, so they give duplicate lines.
        Dim campos = From m In markerConfig.Campos.Where(Function(m) m.MarkerName IsNot Nothing).OrderBy(Function(m) m.MarkerName)
        Dim updates As New List(Of UpdatedCacheDates)
        For Each m In campos
            Dim marker = Values.GetMarkerExec(m.MarkerName)
            If marker Is Nothing Then Continue For
            updates.Add(New UpdatedCacheDates(m.MarkerName, marker.LastUpdated))
        Next
        Dim ttSb As New StringBuilder
        For Each u In updates
            ' "G" uses the current culture's short date and long time; every line, even the last,
            ' ends with a newline.
            ttSb.AppendLine(u.Name & ": " & u.UpdateDate.ToString("G"))
        Next
        Return ttSb.ToString()
    End Function
End Class
End Namespace
