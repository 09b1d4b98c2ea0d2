' Keeps a list of per-marker update settings keyed by marker name, compared without regard to
' letter case or surrounding spaces. GetConfig looks up one entry. SaveConfig swaps any existing
' entry for that name with a new one, so the list holds at most one entry per normalized name as
' long as it is changed only through SaveConfig. UpdateConfig applies the same normalization in
' Equals and GetHashCode.
Namespace MarkerList
<System.Serializable()> _
Public Class MarkerUpdateConfig
    Public Property Configs As List(Of UpdateConfig)

    Sub New()
        Me.Configs = New List(Of UpdateConfig)
    End Sub

    Public Function GetConfig(markerName As String) As UpdateConfig
        Dim config As UpdateConfig

        ' Returns Nothing when no entry matches. For example, " Abc " finds an entry stored as
        ' "abc". Neither markerName nor any stored MarkerName may be Nothing.
        config = (From c As UpdateConfig In Me.Configs _
                  Where c.MarkerName.ToLower.Trim.Equals(markerName.ToLower.Trim)).FirstOrDefault

        Return config
    End Function

    Public Sub SaveConfig(markerName As String, onlineupdate As Boolean, updatetimespan As TimeSpan?, windowstart As TimeSpan?, windowend As TimeSpan?)
        Dim updateconfig As UpdateConfig

        updateconfig = (From c As UpdateConfig In Me.Configs _
              Where c.MarkerName.ToLower.Trim.Equals(markerName.ToLower.Trim)).FirstOrDefault

        If Not updateconfig Is Nothing Then
            ' The old entry is removed before the add, so the replacement goes to the end of the
            ' list and keeps the caller's casing and spacing of the name.
            Me.Configs.Remove(updateconfig)
        End If

        Me.Configs.Add(New UpdateConfig With {
                       .MarkerName = markerName,
                       .OnlineUpdate = onlineupdate,
                       .UpdateTimespan = updatetimespan,
                       .UpdateWindowStart = windowstart,
                       .UpdateWindowEnd = windowend})

    End Sub

End Class

<System.Serializable()> _
Public Class UpdateConfig
    Public Property MarkerName As String
    Public Property OnlineUpdate As Boolean
    Public Property UpdateTimespan As TimeSpan?
    Public Property UpdateWindowStart As TimeSpan?
    Public Property UpdateWindowEnd As TimeSpan?


    Public Overrides Function Equals(obj As Object) As Boolean
        Dim result As Boolean

        ' The type check runs before the cast, so Nothing or another type returns False instead of
        ' throwing.
        result = obj IsNot Nothing AndAlso
            TypeOf obj Is UpdateConfig AndAlso
            DirectCast(obj, UpdateConfig).MarkerName.ToLower.Trim.Equals(Me.MarkerName.ToLower.Trim)

        Return result
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same lower-cased, trimmed name that Equals compares, so equal entries hash
        ' alike.
        Return Me.MarkerName.ToLower.Trim.GetHashCode
    End Function

End Class

End Namespace
