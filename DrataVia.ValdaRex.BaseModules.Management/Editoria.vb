Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.Monitoring

''' <summary>
''' News sections (Editorias) of the news centre, listed by the news lists and kept by the
''' Editoria admin page.
''' </summary>
Public Class Editoria

    Public Shared Function Load(ByVal Id As Integer) As ValueObjects.Editoria
        Try
            Return DBContext.GetItem(Of ValueObjects.Editoria)(Id)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Unexpected, "CentralNoticias.Management.Editoria.Load", ex.ToString, EventCodes.WFP_Management_Unexpected, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Id 0 adds a new section; any other value updates it. Returns the Id, or 0 on failure.
    ''' </summary>
    Public Shared Function Save(ByRef ItemInfo As ValueObjects.Editoria) As Integer
        Try
            If ItemInfo.Id <> 0 Then
                DBContext.UpdateItem(ItemInfo)
            Else
                DBContext.AddItem(ItemInfo)
            End If
            Return ItemInfo.Id
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Unexpected, "CentralNoticias.Management.Editoria.Save", ex.ToString, EventCodes.WFP_Management_Unexpected, ex)
            Return 0
        End Try
    End Function

    Public Shared Function Delete(ByVal Id As Integer) As Boolean
        Try
            DBContext.DeleteItem(DBContext.GetItem(Of ValueObjects.Editoria)(Id))
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Unexpected, "CentralNoticias.Management.Editoria.Delete", ex.ToString, EventCodes.WFP_Management_Unexpected, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' All sections by name; an empty list when there are none or the read fails.
    ''' </summary>
    Public Shared Function List() As IEnumerable(Of ValueObjects.Editoria)
        Try
            Dim ItemList = DBContext.ListItems(Of ValueObjects.Editoria)(Sort.CreateSortList("Nome", True))
            If ItemList Is Nothing Then ItemList = New List(Of ValueObjects.Editoria)
            Return ItemList
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.Unexpected, "CentralNoticias.Management.Editoria.List", ex.ToString, EventCodes.WFP_Management_Unexpected, ex)
            Return New List(Of ValueObjects.Editoria)
        End Try
    End Function

End Class
