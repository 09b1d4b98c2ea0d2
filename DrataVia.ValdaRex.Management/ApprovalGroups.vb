' Manages approval groups through DBContext, keyed by Id. It mirrors Approval.Flow, with two
' differences: List always filters on AreaId and sorts by Order, and successful Create, Update and
' Delete each raise an Information event. Reads use CacheType.Default. A missing group comes back
' as a new empty ApprovalGroup. Failures are logged as Error events and become Nothing, False, 0
' or an empty list.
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
    ''' Second nested class of the partial Approval class; like Flow, it holds only shared methods.
    ''' </summary>
    Public Class Group


        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Gets a  object with all the information
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function GetInfo(ByVal Id As Integer) As ApprovalGroup

            ' Fetches the group whose Id matches.
            Try
                ' Get the item from the database


                Dim objApprovalGroup As ApprovalGroup = DBContext.GetItem(Of ApprovalGroup)(Id, Nothing, Nothing, CacheType.Default)

                ' A group that does not exist yields an empty object, so Nothing from this method
                ' signals only a caught exception.
                If objApprovalGroup Is Nothing Then
                    objApprovalGroup = New ApprovalGroup

                End If

                Return objApprovalGroup

            Catch exc As Exception
                Events.Raise(EventTypes.Error, "Management.Approval.Group.GetInfo", exc.ToString(), EventCodes.MngApprovalError, exc)
                Return Nothing

            End Try

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Deletes the Group Id
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function Delete(ByVal Id As Integer) As Boolean

            ' Returns True once the delete and its Information event both complete.
            Try

                DBContext.DeleteItem(GetType(ApprovalGroup), Id, "")

                ' Runs only after DeleteItem returns. An exception from this Raise would also
                ' reach the Catch and yield False.
                Events.Raise(EventTypes.Information, "Management.Approval.Group.Delete", "Id : " & Id, EventCodes.MngApprovalError, Nothing)

                Return True

            Catch exc As Exception

                Events.Raise(EventTypes.Error, "Management.Approval.Group.Delete", exc.ToString(), EventCodes.MngApprovalError, exc)

                Return False
            End Try

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Lists Groups Attributes
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function List(ByVal AreaId As Integer) As ArrayList

            ' Unlike Flow.List, the AreaId filter is always applied, so passing 0 returns only
            ' groups whose AreaId is 0.
            Try

                ' Equality filter on AreaId, sorted by Order, copied into a new ArrayList.
                Return New ArrayList(DBContext.ListItems(Of ApprovalGroup)(Sort.CreateSortList("Order", True), Filter.CreateFilter(Expressions.CreateFilter("AreaId", IListFilter.CompareType.Equals, AreaId, True)), Nothing, 0, 0, Nothing, True, CacheType.Default))

            Catch exc As Exception
                Events.Raise(EventTypes.Error, "Management.Approval.Group.List", exc.ToString(), EventCodes.MngApprovalError, exc)
                ' An empty list here is also what the caller gets when the area simply has no
                ' groups.
                Return New ArrayList

            End Try

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a new Group Attributes
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function Create(ByRef ApprovalInfo As ApprovalGroup) As Integer

            ' ApprovalInfo is ByRef, so the caller keeps the object that AddItem worked on.
            Try
                DBContext.AddItem(Of ApprovalGroup)(ApprovalInfo, Nothing)
                ' The message is built by concatenation. For AreaId 3 and GroupId 12 it reads
                ' "AreaId : 3 GroupId : 12".
                Events.Raise(EventTypes.Information, "Management.Approval.Group.Create", "AreaId : " & ApprovalInfo.AreaId & " GroupId : " & ApprovalInfo.GroupId, EventCodes.MngApprovalError, Nothing)
                ' Id is read after the add completes and is returned as the new group's
                ' identifier.
                Return ApprovalInfo.Id

            Catch exc As Exception
                Events.Raise(EventTypes.Error, "Management.Approval.Group.Create", exc.ToString(), EventCodes.MngApprovalError, exc)

                ' 0 is returned when the add or its event throws.
                Return 0
            End Try

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Updates a Group Attributes
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Shared Function Update(ByRef ApprovalInfo As ApprovalGroup) As Boolean

            ' True only after the update and the Information event both finish without throwing.
            Try

                DBContext.UpdateItem(Of ApprovalGroup)(ApprovalInfo, Nothing)
                ' Logs GroupId and Id, so both values must already be set on ApprovalInfo before
                ' the call.
                Events.Raise(EventTypes.Information, "Management.Approval.Group.Update", "GroupId : " & ApprovalInfo.GroupId & " Id : " & ApprovalInfo.Id, EventCodes.MngApprovalError, Nothing)
                Return True

            Catch exc As Exception
                Events.Raise(EventTypes.Error, "Management.Approval.Group.Update", exc.ToString(), EventCodes.MngApprovalError, exc)

                Return False
            End Try

        End Function


    End Class
End Class
