Imports DrataVia.ValdaRex.BaseModules.Management.UserBook
Imports DrataVia.ValdaRex.BaseModules.ValueObjects

''' <summary>
''' The contact book's list (UserBook module): one UserListItem for each entry that the book's
''' settings and the search text select.
''' </summary>
Public Class UserList
    Inherits System.Web.UI.UserControl

    Protected WithEvents rptUsers As Global.System.Web.UI.WebControls.Repeater

    Private BookSettings As UserBookSettings

    Friend Sub List(settings As UserBookSettings, search As String)
        BookSettings = settings
        rptUsers.DataSource = Management.UserBook.List(settings, search)
        rptUsers.DataBind()
    End Sub

    Private Sub rptUsers_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptUsers.ItemDataBound
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim userItem As UserListItem = TryCast(e.Item.FindControl("userItem"), UserListItem)
            If userItem IsNot Nothing Then userItem.LoadItem(BookSettings, CType(e.Item.DataItem, UserBookItem))
        End If
    End Sub

End Class
