Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.Management.UserBook
Imports DrataVia.Library.Encryption
Imports DrataVia.Globalization

''' <summary>
''' Configure page of the phone book module (UserBook1.ConfigPage), the twin of Files2: the book's
''' options, its fields (shown in the list or in a contact's details, their order, titles and links) and,
''' for a book of its own contacts, those contacts (UserListEdit).
''' </summary>
Partial Public Class UserBookConfig
    Inherits System.Web.UI.Page

    Protected Overrides Function SaveViewState() As Object
        ' The settings are loaded only on the first request, so they travel with the view state.
        Return New UserBookConfigState() With {.BaseState = MyBase.SaveViewState(), .Settings = BookSettings}
    End Function

    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim state = TryCast(savedState, UserBookConfigState)
        Dim baseState = savedState
        If (state IsNot Nothing) Then
            baseState = state.BaseState
            BookSettings = state.Settings
        End If
        MyBase.LoadViewState(baseState)
    End Sub

    ''' <summary>
    ''' View state serializes this object, so both properties must be serializable.
    ''' </summary>
    <Serializable>
    Private Class UserBookConfigState
        Public Property BaseState() As Object
        Public Property Settings As UserBookSettings
    End Class

    Private Property BookSettings As UserBookSettings
    Private ReadOnly Property ContentId As Integer
        Get
            Return DecNumber(Request("ID"))
        End Get
    End Property

    Private Sub UserBookConfig_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only an editor of the content opens its settings, as ModuleConfig checks.
        If Not DrataVia.ValdaRex.PortalCore.Security.User.IsContentEditor(ContentId) Then
            Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        If Not Page.IsPostBack Then
            TrataRegionalization()
            LoadSettings()
        End If
        Page.Title = Glossary.GetText("configuration", Nothing)
    End Sub

    Private Sub TrataRegionalization()
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
        ' Set here so that switching to the book's own contacts posts back and shows them.
        chkUseCustomItems.AutoPostBack = True
        ' Column indexes must match the column order declared in the grid markup.
        grdItems.Columns(0).HeaderText = Glossary.GetText("name", Nothing)
        grdItems.Columns(1).HeaderText = Glossary.GetText("email", Nothing)
    End Sub

    Private Sub LoadSettings()
        BookSettings = ModuleSettingsBase(Of UserBookSettings).GetSettings(ContentId)

        chkUseCustomItems.Checked = BookSettings.UseCustomItems
        chkListInactiveUsers.Checked = BookSettings.ListInactiveUsers
        chkListSystemUsers.Checked = BookSettings.ListSystemUsers
        chkHideSearch.Checked = BookSettings.HideSearch
        chkListOnLoad.Checked = BookSettings.ListOnLoad
        chkOpenListInPopup.Checked = BookSettings.OpenListInPopup

        rptFields.DataSource = BookSettings.Fields
        rptFields.DataBind()
        CheckCustomItems()
    End Sub

    Private Sub rptFields_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptFields.ItemDataBound
        If e.Item.ItemType <> ListItemType.Item AndAlso e.Item.ItemType <> ListItemType.AlternatingItem Then Return
        Dim field = CType(e.Item.DataItem, UserBookSettings.UserBookFieldSettings)
        CType(e.Item.FindControl("lblField"), Label).Text = If(String.IsNullOrWhiteSpace(field.Name), field.Key, field.Name)
        CType(e.Item.FindControl("chkDisplayInList"), CheckBox).Checked = field.DisplayInList
        CType(e.Item.FindControl("chkDisplayInDetails"), CheckBox).Checked = field.DisplayInDetails
        CType(e.Item.FindControl("txtOrder"), TextBox).Text = CStr(field.Order)
        CType(e.Item.FindControl("txtTitle"), TextBox).Text = If(field.Title, String.Empty)
        CType(e.Item.FindControl("ddlLink"), DropDownList).SelectedValue = CStr(CInt(field.Link))
    End Sub

    ''' <summary>
    ''' The field rows stand in the order of the settings' fields, so each row is read back into the
    ''' field at its index.
    ''' </summary>
    Private Sub ReadSettings()
        BookSettings.UseCustomItems = chkUseCustomItems.Checked
        BookSettings.ListInactiveUsers = chkListInactiveUsers.Checked
        BookSettings.ListSystemUsers = chkListSystemUsers.Checked
        BookSettings.HideSearch = chkHideSearch.Checked
        BookSettings.ListOnLoad = chkListOnLoad.Checked
        BookSettings.OpenListInPopup = chkOpenListInPopup.Checked

        Dim fields = BookSettings.Fields.ToArray()
        For Each row As RepeaterItem In rptFields.Items
            Dim field = fields(row.ItemIndex)
            field.DisplayInList = CType(row.FindControl("chkDisplayInList"), CheckBox).Checked
            field.DisplayInDetails = CType(row.FindControl("chkDisplayInDetails"), CheckBox).Checked
            Dim order As Integer
            If Integer.TryParse(CType(row.FindControl("txtOrder"), TextBox).Text, order) Then field.Order = order
            field.Title = CType(row.FindControl("txtTitle"), TextBox).Text
            field.Link = CType(CInt(CType(row.FindControl("ddlLink"), DropDownList).SelectedValue), UserBookSettings.UserBookFieldSettings.LinkOptions)
        Next
    End Sub

    Private Sub chkUseCustomItems_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseCustomItems.CheckedChanged
        ' The contacts are read and written as the book's kind says, so the choice applies at once.
        BookSettings.UseCustomItems = chkUseCustomItems.Checked
        CheckCustomItems()
    End Sub

    ''' <summary>
    ''' A book of the portal's members has no contacts of its own to edit.
    ''' </summary>
    Private Sub CheckCustomItems()
        phCustom.Visible = BookSettings.UseCustomItems
        ListItems()
    End Sub

    Private Sub ListItems()
        If BookSettings?.UseCustomItems Then
            grdItems.DataSource = Management.UserBook.List(BookSettings, Nothing)
            grdItems.DataBind()
        End If
    End Sub

    Private Sub grdItems_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles grdItems.RowCommand
        If Not String.IsNullOrWhiteSpace(CStr(e.CommandArgument)) AndAlso IsNumeric(e.CommandArgument) Then
            ueEditor.LoadItem(BookSettings, CInt(e.CommandArgument))
        End If
    End Sub

    Private Sub ueEditor_ItemChanged(sender As Object, e As EventArgs) Handles ueEditor.ItemChanged
        ListItems()
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        ReadSettings()
        If BookSettings.Save() Then
            EditorManager1.CloseRefresh()
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Glossary.GetText("errwrite", Nothing) & "');", True)
        End If
    End Sub

End Class
