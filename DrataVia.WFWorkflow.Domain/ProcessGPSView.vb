' Manages the GPS views of a process stored through DBContext, with the list and read calls
' passing CacheType.None. Views are listed per process, ordered by Priority and then Name, and the
' view with Priority -1 is the default. SetDefault moves that mark, and CreateDefault adds a first
' default view when a process has none. Save chooses between insert and update from the Id and
' assigns a GUID Identifier when none is set.
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.WFWorkflow.Objects

''' <summary>
''' Create a new Listview object.
''' </summary>
Public Module ProcessGPSView

    Public Function GetDefaultGPSName() As String
        Return MngGlossary.GetText("gpsdefaultname")
    End Function

    Public Const DefaultGPSProvider As String = "BE4FC432-8B7D-444B-BD41-6B2DEC60F119"

    ''' <summary>
    ''' Returns Nothing, not an empty list, for processId 0, so callers must check before iterating.
    ''' </summary>
    Public Function List(processId As Integer) As IEnumerable(Of Objects.ProcessGPSView)
        Dim rst As IEnumerable(Of Objects.ProcessGPSView) = Nothing
        If processId <> 0 Then
            Dim filterItem = Filter.CreateFilter(Expressions.CreateFilter("ProcessId", IListFilter.CompareType.Equals, processId, True))
            ' Ascending Priority puts the default view (-1) ahead of the others (0), with Name
            ' breaking ties.
            Dim sortList = Sort.CreateSortList("Priority", True)
            sortList.Add(Sort.CreateSortCriteria("Name", True))

            rst = DBContext.ListItems(Of Objects.ProcessGPSView)(sortList, filterItem, Nothing, 0, 0, Nothing, True, CacheType.None)
        Else
            rst = Nothing
        End If
        Return rst
    End Function

    Public Function Read(id As Integer) As Objects.ProcessGPSView
        Return DBContext.GetItem(Of Objects.ProcessGPSView)(id, Nothing, Nothing, CacheType.None)
    End Function

    Friend Sub AddMapView(processId As Integer)
        ' The empty Catch swallows any exception, so callers get no signal when the view is not
        ' stored.
        Try


            Dim view As New Objects.ProcessGPSView() With {
                .Id = -processId,
                .ProcessId = processId,
                .Name = GetDefaultGPSName(),
                .AccessList = String.Empty,
                .Priority = -1,
                .ProviderIdentifier = DefaultGPSProvider
            }

            Save(view)
        Catch ex As Exception

        End Try
    End Sub

    Friend Sub SetDefault(id As Integer)
        Dim view = Domain.ProcessGPSView.Read(id)
        If view Is Nothing Then
            Return
        End If

        Dim viewlist = Domain.ProcessGPSView.List(view.ProcessId)

        ' Every view of the same process is reassigned: the chosen id gets Priority -1 and the
        ' rest get 0. All of them are then written in one bulk update.
        For Each v In viewlist
            v.Priority = If(v.Id = id, -1, 0)
        Next

        DBContext.BulkUpdate(Of Objects.ProcessGPSView)(viewlist)
    End Sub

    Public Sub Save(ByRef item As Objects.ProcessGPSView)
        If item Is Nothing Then
            Return
        End If
        ' A negative Id is never written. Id 0 means a new row to insert, and a positive Id means
        ' an existing row to update.
        If item.Id < 0 Then
            Return
        End If

        If String.IsNullOrWhiteSpace(item.Identifier) Then
            item.Identifier = Guid.NewGuid().ToString()
        End If

        If item.Id > 0 Then
            DBContext.UpdateItem(Of Objects.ProcessGPSView)(item, Nothing)
        Else
            DBContext.AddItem(Of Objects.ProcessGPSView)(item, Nothing)
        End If
    End Sub

    Friend Sub Remove(id As Integer)
        ' Non-positive ids are ignored, and an id with no stored view does nothing.
        If id <= 0 Then
            Return
        End If

        Dim view = Read(id)
        If view IsNot Nothing Then
            DBContext.DeleteItem(Of Objects.ProcessGPSView)(view, Nothing, False)
        End If
    End Sub

    Friend Sub CreateDefault(processid As Integer)
        If processid <= 0 Then
            Return
        End If

        Dim defaultlist = List(processid)
        ' Only a process with no views gets one, so repeated calls add at most one default view.
        If defaultlist Is Nothing OrElse Not defaultlist.Any Then
            Save(New Objects.ProcessGPSView With {
                 .AccessList = String.Empty,
                 .Configuration = String.Empty,
                 .Name = MngGlossary.GetText("gps"),
                 .Priority = -1,
                 .ProcessId = processid,
                 .ProviderIdentifier = DefaultGPSProvider
                })
        End If
    End Sub
End Module
