' Static helpers that read, list, create, update and delete approval comments attached to pages,
' plus a listing of recently published pages. Single-item work goes through DBContext, and every
' method except GetLastComment and ListLastPublished catches its own exceptions, raises an error
' event and returns a default (Nothing, False, 0 or an empty list) instead of throwing. List
' returns one page's comments ordered by Timestamp. GetLastComment takes the first of them, and
' Create uses that to deactivate the previous comment after inserting the new one.
' ListLastPublished caches a stored procedure's table per area and publisher name, then filters
' its rows by reader roles.
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.AccessManagement
Imports DrataVia
Imports DrataVia.DataAccess.Controls
Imports DrataVia.DataAccess
Imports DrataVia.Monitoring
Imports DrataVia.Library

Public Class ApprovalComment

  Public Shared Function GetInfo(ByVal Id As Integer) As DrataVia.ValdaRex.ValueObjects.ApprovalComment
    Try

      ' The read uses the request cache, so repeated lookups of the same Id within one request may
      ' not reach the database.
      Return DBContext.GetItem(Of ValdaRex.ValueObjects.ApprovalComment)(Id, Nothing, Nothing, Library.CacheManagement.CacheType.RequestCache)

    Catch ex As Exception
      Events.Raise(EventTypes.Error, "Management.ApprovalComment.GetInfo", ex.ToString, EventCodes.ApprovalComment, ex)
      Return Nothing
    End Try

  End Function

  Public Shared Function Delete(ByVal Id As Integer) As Boolean
    Try

      DBContext.DeleteItem(GetType(ValdaRex.ValueObjects.ApprovalComment), Id, "")

      Events.Raise(EventTypes.Information, "Management.ApprovalComment.Delete", " Id : " & Id, EventCodes.ApprovalComment, Nothing)

      Return True
    Catch ex As Exception
      Events.Raise(EventTypes.Error, "Management.ApprovalComment.Delete", ex.ToString, EventCodes.ApprovalComment, ex)
      Return False
    End Try
  End Function

  Public Shared Function GetLastComment(ByVal PageId As Integer) As ValdaRex.ValueObjects.ApprovalComment

    ' List never returns Nothing, because its catch returns an empty list, so Count is always safe
    ' here; a listing error therefore looks the same as a page with no comments.
    Dim approvals As ArrayList = List(PageId)
    If (approvals.Count = 0) Then
      Return Nothing
    Else
      ' Index 0 is the first entry in List's Timestamp ordering, and Create treats it as the
      ' page's latest comment.
      Return CType(approvals(0), ValdaRex.ValueObjects.ApprovalComment)
    End If

  End Function

  Public Shared Function List(ByVal PageId As Integer) As ArrayList
    Try

      Dim sortList = Sort.CreateSortList("Timestamp", False)
      Dim items = DBContext.ListItems(Of ValdaRex.ValueObjects.ApprovalComment)(sortList, Filter.CreateFilter(Expressions.CreateFilter("PageId", DMPAttributes.Interfaces.IListFilter.CompareType.Equal, PageId, True)), Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.RequestCache)
      Return New ArrayList(items)

    Catch ex As Exception
      Events.Raise(EventTypes.Error, "Management.ApprovalComment.List", ex.ToString, EventCodes.ApprovalComment, ex)
      Return New ArrayList
    End Try
  End Function



  Public Shared Function ListLastPublished(Optional ByVal AreaId As Integer = 0, Optional ByVal PublisherName As String = "") As ArrayList

    ' The cache entry is per AreaId, where 0 means no area filter. It holds a dictionary from
    ' publisher name to result table, so every publisher filter for one area shares a single
    ' entry.
    Dim cacheman As Dictionary(Of String, DataTable) = TryCast(CacheManagement.GetFromCache("LastPublish." & AreaId), Dictionary(Of String, DataTable))

    Dim dt As DataTable = Nothing
    If Not (cacheman Is Nothing) Then
      cacheman.TryGetValue(PublisherName, dt)
    End If

    If dt Is Nothing Then
      Dim cmd As New DACommand()
      cmd.CommandText = "por_ListLastPublished"
      cmd.CommandType = CommandType.StoredProcedure

      ' A blank or whitespace-only name adds no filter parameter, but the table is still cached
      ' under the untrimmed name.
      If Not PublisherName.Trim = "" Then
        cmd.Parameters.Add(New DAParameter("@IN_PUBLISHERNAME", DATypes.varchar, 200))
        cmd.Parameters("@IN_PUBLISHERNAME").Value = PublisherName
      End If

      If Not AreaId = 0 Then
        cmd.Parameters.Add(New DAParameter("@IN_AREAID", DATypes.Int))
        cmd.Parameters("@IN_AREAID").Value = AreaId
      End If

      dt = DAContext.ExecuteDataTable("ValdaRex", cmd, "")

      ' A copy is built rather than changing the cached dictionary in place, and the whole entry
      ' is then replaced, so anyone already holding the old dictionary does not see it change.
      If cacheman Is Nothing Then cacheman = New Dictionary(Of String, DataTable) Else cacheman = New Dictionary(Of String, DataTable)(cacheman)
      cacheman(PublisherName) = dt
      CacheManagement.SaveToCache("LastPublish." & AreaId, cacheman)
    End If

    Dim items As New ArrayList
    For Each dr As DataRow In dt.Rows
      ' Rows without a page id are skipped entirely.
      If Not IsDBNull(dr("PAG_N_ID")) Then
        ' Reader lists are checked from page, to area, to the POR column, and the first non-empty
        ' list decides, even when it denies. For example, an empty page list plus an area list the
        ' user is not in gives False, and the POR list is never consulted.
        Dim hasaccess As Nullable(Of Boolean)

        If Not IsDBNull(dr("PAG_C_READERS")) AndAlso Not dr("PAG_C_READERS").ToString.Trim = "" Then
          hasaccess = AccessManagement.Security.IsInRoles(dr("PAG_C_READERS").ToString.Trim)
        End If

        If Not hasaccess.HasValue Then
          If Not IsDBNull(dr("ARE_C_READERS")) AndAlso Not dr("ARE_C_READERS").ToString.Trim = "" Then
            hasaccess = AccessManagement.Security.IsInRoles(dr("ARE_C_READERS").ToString.Trim)
          End If
        End If

        If Not hasaccess.HasValue Then
          If Not IsDBNull(dr("POR_C_READERS")) AndAlso Not dr("POR_C_READERS").ToString.Trim = "" Then
            hasaccess = AccessManagement.Security.IsInRoles(dr("POR_C_READERS").ToString.Trim)
          End If
        End If

        ' With no reader list at any level, the page is visible to everyone.
        If Not hasaccess.HasValue Then
          hasaccess = True
        End If

        If hasaccess Then
          Dim itemInfo As New ValdaRex.ValueObjects.ApprovalComment()
          itemInfo.PageId = CType(dr("PAG_N_ID"), Integer)

          If Not IsDBNull(dr("PAG_C_TITLE")) Then
            itemInfo.PageTitle = CType(dr("PAG_C_TITLE"), String)
          Else
            itemInfo.PageTitle = ""
          End If

          itemInfo.AreaId = CType(dr("ARE_N_ID"), Integer)
          If Not IsDBNull(dr("ARE_C_NAME")) Then
            itemInfo.AreaName = CType(dr("ARE_C_NAME"), String)
          Else
            itemInfo.AreaName = ""
          End If

          itemInfo.Commment = ""
          itemInfo.Timestamp = CType(dr("PAG_D_LASTPUBLISH"), Date)

          ' A comment is shown only when the last publish happened before its timestamp plus three
          ' minutes. A comment at 10:00 with a publish at 10:02 is kept; a publish at 10:05 leaves
          ' Commment blank.
          If Not IsDBNull(dr("APC_C_COMMENT")) AndAlso Not String.IsNullOrEmpty(dr("APC_C_COMMENT")) Then
            Dim max As Date = CType(dr("APC_D_TIMESTAMP"), Date)
            max = max.AddMinutes(3)
            If itemInfo.Timestamp < max Then
              itemInfo.Commment = CType(dr("APC_C_COMMENT"), String)
            End If
          End If

          If Not IsDBNull(dr("PAG_C_LASTPUBLISHER")) Then
            itemInfo.Publisher = CType(dr("PAG_C_LASTPUBLISHER"), String)
          Else
            itemInfo.Publisher = ""
          End If
          items.Add(itemInfo)
        End If
      End If
    Next

    Return items

  End Function

  ''' <summary>
  ''' ItemInfo is changed in place: Active is set, and AddItem is expected to fill CommentId.
  ''' </summary>
  Public Shared Function Create(ByRef ItemInfo As ValdaRex.ValueObjects.ApprovalComment) As Integer
    Try

      ' The previous newest comment is marked inactive once the new one is saved, so only the
      ' latest comment on a page stays active.
      Dim oldApproval As ValdaRex.ValueObjects.ApprovalComment = GetLastComment(ItemInfo.PageId)

      ItemInfo.Active = True
      DBContext.AddItem(Of ValdaRex.ValueObjects.ApprovalComment)(ItemInfo, Nothing)

      ' A zero id means the insert did not produce a record. Throwing sends control to the catch,
      ' which returns 0 and leaves the old comment active.
      If ItemInfo.CommentId = 0 Then Throw New Exception("Error on saving approval comment info")

      ' If this update fails, the new comment stays saved but the method still returns 0.
      If Not oldApproval Is Nothing Then
        oldApproval.Active = False
        DBContext.UpdateItem(Of ValdaRex.ValueObjects.ApprovalComment)(oldApproval, Nothing)
      End If

      Events.Raise(EventTypes.Information, "Management.ApprovalComment.Create", "PageId : " & ItemInfo.PageId & " Id : " & ItemInfo.CommentId, EventCodes.ApprovalComment, Nothing)

      Return ItemInfo.CommentId

    Catch ex As Exception
      Events.Raise(EventTypes.Error, "Management.ApprovalComment.Create", ex.ToString, EventCodes.ApprovalComment, ex)
      Return 0
    End Try
  End Function

  Public Shared Function Update(ByRef ItemInfo As ValdaRex.ValueObjects.ApprovalComment) As Boolean
    Try

      ' No check is made on CommentId or Active; the object is saved as given.
      DBContext.UpdateItem(Of ValdaRex.ValueObjects.ApprovalComment)(ItemInfo, Nothing)
      Events.Raise(EventTypes.Information, "Management.ApprovalComment.Update", "PageId : " & ItemInfo.PageId & " Id : " & ItemInfo.CommentId, EventCodes.ApprovalComment, Nothing)

      Return True

    Catch ex As Exception
      Events.Raise(EventTypes.Error, "Management.ApprovalComment.Update", ex.ToString, EventCodes.ApprovalComment, ex)
      Return False
    End Try
  End Function


End Class
