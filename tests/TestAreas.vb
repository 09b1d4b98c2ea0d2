''' <summary>
''' A portal and an area of a test's own, each with its own folders, named after the test's subject, so that what
''' the test writes under the area's data folder stays apart from other tests.
''' </summary>
Public Module TestAreas

    Public Function NewArea(subject As String) As DrataVia.ValdaRex.ValueObjects.Area
        Dim key As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim portalAlias As String = subject.Substring(0, 1).ToLower() & key
        Dim portal As New DrataVia.ValdaRex.ValueObjects.Portal With {.Name = subject & " " & key, .Alias = portalAlias, .Folder = portalAlias & "/"}
        DrataVia.DataMapper.DBContext.AddItem(portal)
        Dim area As New DrataVia.ValdaRex.ValueObjects.Area With {.Name = subject & " " & key, .Alias = subject.ToLower(), .Folder = subject.ToLower() & "/", .Portal = portal}
        DrataVia.DataMapper.DBContext.AddItem(area)
        Return area
    End Function

End Module
