' Wraps the DBContext create, read, update, delete and list calls for Location records, reporting
' each failure through Events.Raise under a source name specific to the method. Get, add, update
' and list log the exception and rethrow it. Delete instead turns every failure into a False
' result, reporting a reference-constraint conflict as a validation error and anything else as an
' exception error.
Imports DrataVia.Objects
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Monitoring
Imports DrataVia.Library.CacheManagement

Public Module LocationManager
    Public Function GetLocation(ByVal LocationId As String) As Objects.Location
        Try
            ' CInt converts the string id, so "12" reads item 12. Text that isn't numeric throws
            ' before the database is reached, and is logged and rethrown like any other failure.
            Return DBContext.GetItem(Of Location)(CInt(LocationId))
        Catch ex As Exception
            Events.Raise(EventTypes.ExceptionError, "AccessManagement.Location.GetLocation", ex.ToString)
            Throw
        End Try
    End Function

    Public Function AddLocation(ByVal LocationInfo As Objects.Location) As Integer
        Try
            DBContext.AddItem(Of Location)(LocationInfo)
            ' The returned id is read from the same object that was passed to AddItem, after that
            ' call returns.
            Return LocationInfo.Id
        Catch ex As Exception
            Events.Raise(EventTypes.ExceptionError, "AccessManagement.Location.AddLocation", ex.ToString)
            Throw
        End Try
    End Function

    Public Function UpdateLocation(ByVal LocationInfo As Objects.Location) As Boolean
        Try
            DBContext.UpdateItem(Of Location)(LocationInfo)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.ExceptionError, "AccessManagement.Location.UpdateLocation", ex.ToString)
            Throw
        End Try
    End Function

    Public Function DeleteLocation(ByVal LocationId As Integer) As Boolean
        Try
            DBContext.DeleteItem(Of Location)(LocationId.ToString, String.Empty, False)
            Return True
        Catch ex As Exception
            ' The check relies on the database's message wording appearing in the exception text.
            ' Any other wording falls through to the generic exception-error branch.
            If ex.ToString.Contains("The DELETE statement conflicted with the REFERENCE constraint") Then
                Events.Raise(EventTypes.ValidationError, "AccessManagement.Location.DeleteLocation", "Selected location is in use by a user. Location cannot be deleted.")
            Else
                Events.Raise(EventTypes.ExceptionError, "AccessManagement.Location.DeleteLocation", ex.ToString)
            End If
            ' Failures are swallowed here, so callers must check the Boolean result rather than
            ' catch an exception.
            Return False
        End Try
    End Function

    Public Function ListLocations(Optional ByVal SortFields As List(Of Interfaces.ISortCriteria) = Nothing, Optional ByVal ListFilter As FilterItem = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IEnumerable(Of Location)
        Try
            Return DBContext.ListItems(Of Location)(SortFields, ListFilter, , MaximumRows, StartRowIndex)
        Catch ex As Exception
            Events.Raise(EventTypes.ExceptionError, "AccessManagement.Location.ListLocations", ex.ToString)
            Throw
        End Try
    End Function

End Module
