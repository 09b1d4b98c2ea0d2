' Static create, read, update and delete for Window records through DBContext. Each method wraps
' its call in a Try block. On any exception it raises an Exception monitoring event tagged with
' the method name and the workspace event code. It then returns a failure value instead of
' throwing: Nothing, False or 0.
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement
Imports DrataVia.ValdaRex.BaseModules.Management.UserBook

Public Class Windows

    Public Shared Function GetInfo(ByVal Id As Integer) As ValdaRex.BaseModules.ValueObjects.Window
        Try
            Return DBContext.GetItem(Of Window)(Id, Nothing, Nothing, CacheType.Collection)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Exception, "Management.Windows.GetInfo", ex.ToString, EventCodes.KUIWorkspaces, ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Loads through the collection cache first; when no window exists for the Id, nothing is
    ''' deleted and the result is still True.
    ''' </summary>
    Public Shared Function Delete(ByVal Id As Integer) As Boolean
        Try
            Dim _Window = DBContext.GetItem(Of Window)(Id, Nothing, Nothing, CacheType.Collection)
            If _Window IsNot Nothing Then

                DBContext.DeleteItem(_Window)
            End If
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Exception, "Management.Windows.Delete", ex.ToString, EventCodes.KUIWorkspaces, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the ContentId set on the window after AddItem. A value of 0 counts as a failed save
    ''' and goes through the same logging path, so the caller gets 0.
    ''' </summary>
    Public Shared Function Create(ByRef WindowInfo As DrataVia.ValdaRex.BaseModules.ValueObjects.Window) As Integer
        Try

            DBContext.AddItem(WindowInfo)

            If WindowInfo.ContentId = 0 Then
                Throw New Exception("Error on saving window info")
            Else
                Return WindowInfo.ContentId
            End If

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Exception, "Management.Windows.Create", ex.ToString, EventCodes.KUIWorkspaces, ex)
            Return 0
        End Try

    End Function

    Public Shared Function Update(ByRef WindowInfo As DrataVia.ValdaRex.BaseModules.ValueObjects.Window) As Boolean
        Try

            DBContext.UpdateItem(WindowInfo)
            Return True

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Exception, "Management.Windows.Update", ex.ToString, EventCodes.KUIWorkspaces, ex)
            Return False
        End Try

    End Function

End Class
