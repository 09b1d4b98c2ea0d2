' Static data-access helpers for tag records. Single-record fetch, create, update and delete go
' through DataMapper.DBContext with the ValueObjects.Tags type. ListCommon and ListbyTag instead
' call stored procedures through DAContext on the "ValdaRex" connection and read the TAG_C_NAME
' column. Filtered listing builds an AND chain of equality filters from whichever of name,
' Identifier and Qualifier are non-blank, sorted by Name. The Identifier/Qualifier Delete reuses
' that listing in rethrow mode. Each public method catches exceptions, raises an Error event and
' returns a fallback value instead of throwing.
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataAccess
Imports DrataVia.DataAccess.Controls
Imports DrataVia.Library.CacheManagement

Public Class Tags
    ''' <summary>
    ''' Returns a new empty Tags when no record matches, and Nothing only after an exception, so
    ''' callers can tell a missing record from a failure.
    ''' </summary>
    Public Shared Function GetInfo(ByVal Id As Integer) As ValueObjects.Tags
        Try
            Dim result As ValueObjects.Tags = DataMapper.DBContext.GetItem(Of ValueObjects.Tags)(Id, Nothing, Nothing, CacheType.Default)
            If result Is Nothing Then
                result = New ValueObjects.Tags
            End If
            Return result
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.Tags.GetInfo", ex.ToString(), EventCodes.ValdaRex, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The integer key is converted with CStr before DeleteItem. True means DeleteItem did not
    ''' throw.
    ''' </summary>
    Public Shared Function Delete(ByVal Id As Integer) As Boolean
        Try
            DataMapper.DBContext.DeleteItem(Of ValueObjects.Tags)(CStr(Id), String.Empty, False)
            ' Raised only once DeleteItem has returned without throwing, with a message such as
            ' "Id : 42".
            Events.Raise(EventTypes.Security, "Management.Tags.Delete", "Id : " & Id, EventCodes.ValdaRex, Nothing)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.Portal.Delete", ex.ToString(), EventCodes.ValdaRex, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every tag whose Identifier and Qualifier both match, whatever its name. It returns
    ''' True even when nothing matched.
    ''' </summary>
    Public Shared Function Delete(ByVal Identifier As String, ByVal Qualifier As String) As Boolean
        Try
            ' Passing an empty tag name leaves only the Identifier and Qualifier filters. If
            ' both are also blank, List would apply no filter, so no tag is deleted.
            If Identifier.Trim() = "" AndAlso Qualifier.Trim() = "" Then Return True
            ' Passing rethrow True sends a listing failure to the catch below, so the method
            ' returns False instead of looping over an empty list and reporting success.
            Dim list As ArrayList = Tags.List("", Identifier, Qualifier, True)
            For i As Integer = 0 To list.Count - 1
                ' The loop stops at the first DeleteItem that throws. The method then returns
                ' False and raises no Security event.
                DataMapper.DBContext.DeleteItem(list(i), Nothing, False)
            Next
            Events.Raise(EventTypes.Security, "Management.Tags.Delete", "Identifier : " & Identifier & " Qualifier:" & Qualifier, EventCodes.ValdaRex, Nothing)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.Portal.Delete", ex.ToString(), EventCodes.ValdaRex, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns TagsInfo.Id as the object holds it after AddItem. The value is 0 when an exception
    ''' was caught.
    ''' </summary>
    Public Shared Function Create(ByRef TagsInfo As ValueObjects.Tags) As Integer
        Try
            DataMapper.DBContext.AddItem(Of ValueObjects.Tags)(TagsInfo, Nothing)
            Return TagsInfo.Id
        Catch ex As Exception

            Events.Raise(EventTypes.Error, "Management.Tags.Create", ex.ToString(), EventCodes.ValdaRex, ex)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' True means UpdateItem returned without throwing.
    ''' </summary>
    Public Shared Function Update(ByRef TagsInfo As ValueObjects.Tags) As Boolean
        Try
            DataMapper.DBContext.UpdateItem(Of ValueObjects.Tags)(TagsInfo, Nothing)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.Tags.Update", ex.ToString(), EventCodes.ValdaRex, ex)
            Return False
        End Try
    End Function

    Public Shared Function ListCommon(ByVal Counter As Integer) As Dictionary(Of String, Integer)
        Try
            Dim cmdPortal As New DAcommand() With {
                .CommandText = "por_ListTagsCommon",
                .CommandType = CommandType.StoredProcedure
            }
            cmdPortal.Parameters.Add(New DAParameter("@IN_COUNT", Counter, DATypes.VarChar))
            Dim DT_Portal As DataTable = DAContext.ExecuteDataTable("ValdaRex", cmdPortal, "")
            Dim result As New Dictionary(Of String, Integer)
            For Each Row As DataRow In DT_Portal.Rows
                If Not IsDBNull(Row("TAG_C_NAME")) Then
                    result.Add(Row("TAG_C_NAME").ToString(), Integer.Parse(CStr(Row("ITEMCOUNT"))))
                End If
            Next
            Return result
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.Tags.ListbyTag", ex.ToString(), EventCodes.ValdaRex, ex)
            Return New Dictionary(Of String, Integer)
        End Try
    End Function
    Public Shared Function ListbyTag(ByVal TagName As String) As ArrayList
        Try
            Dim cmdPortal As New DAcommand() With {
                .CommandText = "por_ListTags",
                .CommandType = CommandType.StoredProcedure
            }
            ' The parameter is declared with type and size 150 first, then its value is assigned
            ' by name.
            cmdPortal.Parameters.Add(New DAParameter("@IN_TAGNAME", DATypes.VarChar, 150))
            cmdPortal.Parameters("@IN_TAGNAME").Value = TagName
            Dim DT_Portal As DataTable = DAContext.ExecuteDataTable("ValdaRex", cmdPortal, "")
            Dim result As New ArrayList
            For Each Row As DataRow In DT_Portal.Rows
                If Not IsDBNull(Row("TAG_C_NAME")) Then
                    ' Only names are returned, as strings, and null names are skipped.
                    result.Add(Row("TAG_C_NAME").ToString())
                End If
            Next
            Return result
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Management.Tags.ListbyTag", ex.ToString(), EventCodes.ValdaRex, ex)
            Return New ArrayList
        End Try
    End Function
    ''' <summary>
    ''' A blank argument omits that criterion, so List() with no arguments returns every tag sorted
    ''' by Name. Failures are logged and yield an empty list.
    ''' </summary>
    Public Shared Function List(Optional ByVal tagName As String = "", Optional ByVal Identifier As String = "", Optional ByVal Qualifier As String = "") As ArrayList
        Return List(tagName, Identifier, Qualifier, False)
    End Function

    Private Shared Function List(ByVal tagName As String, ByVal Identifier As String, ByVal Qualifier As String, ByVal rethrow As Boolean) As ArrayList
        Try
            Dim FI As FilterItem = Nothing
            ' The first non-blank criterion becomes the root filter, and later ones are appended
            ' to the root's AndFilter. Example: tagName "", Identifier "A", Qualifier "B" gives a
            ' root Identifier=A with AndFilter [Qualifier=B].
            If tagName.Trim() <> "" Then
                FI = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Name", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, tagName, True))
            End If
            If Identifier.Trim() <> "" Then
                Dim _FI As FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Identifier", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, Identifier, True))
                If FI IsNot Nothing Then
                    FI.AndFilter.Add(_FI)
                Else
                    FI = _FI
                End If


            End If
            If Qualifier.Trim() <> "" Then
                Dim _FI As FilterItem = DataMapper.Filter.CreateFilter(DataMapper.Expressions.CreateFilter("Qualifier", DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.Equals, Qualifier, True))
                If FI IsNot Nothing Then
                    FI.AndFilter.Add(_FI)
                Else
                    FI = _FI
                End If
            End If
            ' FI is still Nothing when all three criteria are blank, so ListItems receives no
            ' filter.
            Dim result As New ArrayList(DataMapper.DBContext.ListItems(Of ValueObjects.Tags)(DataMapper.Sort.CreateSortList("Name", True), FI, Nothing, 0, 0, Nothing, True, CacheType.Default))
            Return result
        Catch ex As Exception
            ' Throw rethrows the original exception without logging here, leaving the caller's
            ' catch to log and decide the result.
            If rethrow Then Throw
            Events.Raise(EventTypes.Error, "Management.Tags.List", ex.ToString(), EventCodes.ValdaRex, ex)
            Return New ArrayList()
        End Try
    End Function

End Class
