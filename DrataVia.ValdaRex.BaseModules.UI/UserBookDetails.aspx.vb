Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.Management.UserBook
Imports DrataVia.Library.Encryption

''' <summary>
''' A contact of a phone book, opened from the book's list (UserListItem, the name's details link) with
''' the book's content id (UBID) and the contact's id (ID): the fields the book shows in a contact's
''' details, in their order, each with its title.
''' </summary>
Partial Public Class UserBookDetails
    Inherits System.Web.UI.Page

    Private Sub UserBookDetails_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Page.IsPostBack Then Return
        Dim settings As UserBookSettings = ModuleSettingsBase(Of UserBookSettings).GetSettings(DecNumber(Request("UBID")))
        Dim item As ValueObjects.UserBookItem = Management.UserBook.Read(settings, DecNumber(Request("ID")))
        If item Is Nothing Then Return

        Dim fields = (From f In settings.Fields Where f.DisplayInDetails Order By f.Order).ToArray()
        ' As in the list, the image field is the member's photo, which contacts of the book's own have not.
        Dim image = fields.FirstOrDefault(Function(f) f.Key.Equals("image", StringComparison.InvariantCultureIgnoreCase))
        avatar.Visible = image IsNot Nothing AndAlso Not settings.UseCustomItems
        If avatar.Visible Then avatar.UserId = item.Id

        rptFields.DataSource = From f In fields
                               Where Not f.Key.Equals("image", StringComparison.InvariantCultureIgnoreCase)
                               Select New KeyValuePair(Of String, String)(If(String.IsNullOrWhiteSpace(f.Title), f.Name, f.Title.Trim()), f.ReadValue(item))
        rptFields.DataBind()
        Page.Title = item.Name
    End Sub

End Class
