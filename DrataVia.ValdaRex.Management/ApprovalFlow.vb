' Loads, lists and saves approval flows through DBContext, where a flow is identified by its
' PageId. GetInfo and List read with CacheType.Default. GetInfo returns an empty ApprovalFlow
' instead of Nothing when no record exists. Each failure is logged as an Error event and turned
' into a sentinel: Nothing from GetInfo, False from Delete and Update, 0 from Create, an empty
' list from List. Flow is nested in the partial Approval class and holds only shared methods.
Imports System
Imports System.Collections
Imports DrataVia.Objects
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring

Partial Public Class Approval

    ''' <summary>
    ''' Only shared members, so no instance is created and nothing is kept between calls.
    ''' </summary>
    Public Class Flow


        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets a  object with all the information
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function GetInfo(ByVal PageId As Integer) As ApprovalFlow

            ' Looks up the flow using PageId as the key, requesting the default cache behavior.
            Try
                ' Get the item from the database


                Dim objApprovalFlow As ApprovalFlow = DBContext.GetItem(Of ApprovalFlow)(PageId, Nothing, Nothing, CacheType.Default)

                ' When no flow exists, a fresh ApprovalFlow with default field values is returned.
                ' For example, GetInfo(42) with nothing stored returns a new empty object, so
                ' Nothing means only that an exception was caught.
                If objApprovalFlow Is Nothing Then
                    objApprovalFlow = New ApprovalFlow

                End If

                Return objApprovalFlow

            Catch exc As Exception
                ' Logged at Error level, lower than the Critical level AccessLogs uses.
                Events.Raise(EventTypes.Error, "Management.Approval.Flow.GetInfo", exc.ToString(), EventCodes.MngApprovalError, exc)
                Return Nothing

            End Try

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Deletes the Flow Id
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function Delete(ByVal PageId As Integer) As Boolean

            ' Deletes by type and key. True means only that DeleteItem raised no exception.
            Try

                DBContext.DeleteItem(GetType(ApprovalFlow), PageId, "")

                Return True

            Catch exc As Exception

                Events.Raise(EventTypes.Error, "Management.Approval.Flow.Delete", exc.ToString(), EventCodes.MngApprovalError, exc)

                Return False
            End Try

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Lists Flow 
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function List(Optional ByVal AreaId As Integer = 0) As ArrayList

            ' An AreaId of 0, which is also the default, lists every flow. Any other value keeps
            ' only flows whose AreaId equals it.
            Try

                Dim strFilter As FilterItem = Nothing

                ' For example, List() applies no filter, while List(7) builds an equality filter
                ' on AreaId = 7.
                If AreaId <> 0 Then
                    strFilter = Filter.CreateFilter(Expressions.CreateFilter("AreaId", IListFilter.CompareType.Equals, AreaId, True))
                End If

                ' Rows are sorted on TimeStamp, and the mapper's result is copied into a new
                ' ArrayList for the caller.
                Return New ArrayList(DBContext.ListItems(Of ApprovalFlow)(Sort.CreateSortList("TimeStamp", True), strFilter, Nothing, 0, 0, Nothing, True, CacheType.Default))

            Catch exc As Exception
                Events.Raise(EventTypes.Error, "Management.Approval.Flow.List", exc.ToString(), EventCodes.MngApprovalError, exc)
                ' On failure the caller gets an empty list, which looks the same as finding no
                ' flows.
                Return New ArrayList

            End Try

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a new Flow
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function Create(ByRef ApprovalInfo As ApprovalFlow) As Integer

            ' ApprovalInfo is passed ByRef and its PageId is read after AddItem returns, so the
            ' caller sees the PageId the object holds after the add.
            Try
                DBContext.AddItem(Of ApprovalFlow)(ApprovalInfo, Nothing)

                Return ApprovalInfo.PageId

            Catch exc As Exception
                Events.Raise(EventTypes.Error, "Management.Approval.Flow.Create", exc.ToString(), EventCodes.MngApprovalError, exc)

                ' 0 is the value returned when the add throws.
                Return 0
            End Try

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Updates a Flow
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function Update(ByRef ApprovalInfo As ApprovalFlow) As Boolean

            ' Writes the object back through the mapper. The result reports only whether
            ' UpdateItem threw.
            Try

                DBContext.UpdateItem(Of ApprovalFlow)(ApprovalInfo, Nothing)

                Return True

            Catch exc As Exception
                Events.Raise(EventTypes.Error, "Management.Approval.Flow.Update", exc.ToString(), EventCodes.MngApprovalError, exc)

                Return False
            End Try

        End Function

    End Class
End Class
