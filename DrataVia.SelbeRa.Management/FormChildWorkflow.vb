' Stores, fetches and deletes FORMCHILD records through DBContext, and lists child items with a
' stored procedure. Each method catches its own exceptions, raises a CriticalError event under
' EventCodes.Forms, and returns a fallback value: Nothing, 0 or False. GetInfo reads through the
' application cache. List always goes to the database. ListChildItems opens its own DataAccess
' session for each call and always closes that session.
Imports DrataVia.Data
Imports DrataVia.Monitoring
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Structs.Constantes

Public Class FormChildWorkflow
    Public Shared Function GetInfo(ByVal activityId As Integer) As FORMCHILD
        Try

            ' The read goes through CacheType.Application, so repeat lookups of the same id may be
            ' served from the application cache.
            Dim ativ As FORMCHILD = DBContext.GetItem(Of FORMCHILD)(activityId, Nothing, Nothing, Library.CacheManagement.CacheType.Application)

            ' A returned object whose Id is 0 counts as not found. Callers get Nothing both for a
            ' missing record and for an empty one.
            If ativ IsNot Nothing AndAlso ativ.Id = 0 Then Return Nothing

            Return ativ

        Catch ex As Exception
            Events.Raise(EventTypes.CriticalError, "FormChildWorkflow.GetInfo()", ex.ToString(), EventCodes.Forms, Nothing)
            Return Nothing
        End Try
    End Function

    Public Shared Function List(ByVal ChildFormAlias As String) As IEnumerable(Of FORMCHILD)
        Try
            Dim __filter As FilterItem
            __filter = Nothing

            ' A null or whitespace alias skips the query and returns Nothing, not an empty
            ' sequence.
            If (Not String.IsNullOrWhiteSpace(ChildFormAlias)) Then
                __filter = Filter.CreateFilter(Expressions.CreateFilter("ChildFormAlias", DMPAttributes.Interfaces.IListFilter.CompareType.[Like], ChildFormAlias, True))
                ' CacheType.None makes every call read fresh rows.
                Return DBContext.ListItems(Of FORMCHILD)(Nothing, __filter, Nothing, 0, 0, Nothing, True, Library.CacheManagement.CacheType.None)
            End If

            Return Nothing
        Catch ex As Exception
            Events.Raise(EventTypes.CriticalError, "FormChildWorkflow.List()", ex.ToString(), EventCodes.Forms, Nothing)
            Return Nothing
        End Try
    End Function


    Public Shared Function Add(ByVal objInfo As FORMCHILD) As Integer
        Try
            DBContext.AddItem(Of FORMCHILD)(objInfo, Nothing)

            ' Returns objInfo.Id as it stands after AddItem. The catch path returns 0 instead.
            Return objInfo.Id
        Catch ex As Exception

            Events.Raise(EventTypes.CriticalError, "FormChildWorkflow.Add()", ex.ToString(), EventCodes.Forms, Nothing)
            Return 0
        End Try
    End Function

    Public Shared Function Update(ByVal objInfo As FORMCHILD) As Boolean
        Try
            DBContext.UpdateItem(Of FORMCHILD)(objInfo, Nothing)

            Return True
        Catch ex As Exception

            Events.Raise(EventTypes.CriticalError, "FormChildWorkflow.Update()", ex.ToString(), EventCodes.Forms, Nothing)
            Return False
        End Try
    End Function

    Public Shared Function Delete(ByVal activityId As Integer) As Boolean
        Try
            ' The integer key is passed to DeleteItem as its string form.
            DBContext.DeleteItem(Of FORMCHILD)(CStr(activityId), String.Empty, False)

            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.CriticalError, "FormChildWorkflow.Delete()", ex.ToString(), EventCodes.Forms, Nothing)
            Return False
        End Try
    End Function

    Public Shared Function ListChildItems(childFormAlias As String, parentFormGuid As String) As System.Data.DataTable
        Dim __da As Data.DataAccess
        Dim __sst As String
        Dim __cmd As DataAccess.Controls.DACommand
        Dim __dts As System.Data.DataTable

        ' If either argument is blank, no session is opened and the method returns Nothing.
        If (String.IsNullOrWhiteSpace(childFormAlias)) OrElse (String.IsNullOrWhiteSpace(parentFormGuid)) Then Return Nothing

        ' FRM_LISTCHILDITEMS takes the child alias, sized 50, and the parent GUID, sized 40.
        __cmd = New DataAccess.Controls.DACommand("FRM_LISTCHILDITEMS")
        __cmd.CommandType = System.Data.CommandType.StoredProcedure

        __cmd.Parameters.Add(New DataAccess.Controls.DAParameter("@FORMALIAS", DataAccess.Controls.DATypes.dbString, 50))
        __cmd.Parameters("@FORMALIAS").Value = childFormAlias
        __cmd.Parameters.Add(New DataAccess.Controls.DAParameter("@PARENTGUID", DataAccess.Controls.DATypes.dbString, 40))
        __cmd.Parameters("@PARENTGUID").Value = parentFormGuid

        __da = New Data.DataAccess
        ' The session key from StartSession ties ExecuteDataTable and Close to the same
        ' connection. The Finally block below closes and disposes it even when the query throws.
        __sst = __da.StartSession(GetConnectionAlias())
        __dts = New System.Data.DataTable

        Try
            ' If this throws, __dts keeps the empty table made above, so the caller gets an empty
            ' DataTable rather than Nothing.
            __dts = __da.ExecuteDataTable(__cmd, __sst)
        Catch ex As Exception
            Events.Raise(EventTypes.CriticalError, __cmd.CommandText, ex.ToString(), EventCodes.Forms, Nothing)
        Finally
            __da.Close(__sst)
            __da.Dispose()
        End Try

        ' This runs after the Finally block whether or not the query threw.
        Events.Raise(EventTypes.Debug, __cmd.CommandText, "OK", EventCodes.Forms, Nothing)

        Return __dts
    End Function
End Class
