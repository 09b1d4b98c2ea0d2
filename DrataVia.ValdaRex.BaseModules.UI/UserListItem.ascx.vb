' Renders one user entry in a list as an optional avatar plus one control per listed field. A
' parent calls LoadItem with the book settings and the item. Both are stored in view state, and
' LoadViewState calls LoadItem again so the dynamically added field controls are rebuilt on
' postback. Only fields flagged for the list are shown, in their configured order. The "image"
' field only sets the avatar link, and every other field becomes a label, an edit link button or a
' hyperlink.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Library
Imports DrataVia.ValdaRex.Controls
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.Management.UserBook
Imports DrataVia.ValdaRex.BaseModules.ValueObjects

Partial Public Class UserListItem
    Inherits UserControl


    ''' <summary>
    ''' Wraps the base view state together with the settings and item, so it must be serializable to
    ''' be stored in view state.
    ''' </summary>
    <Serializable>
    Private Class UserListItemState
        Public Property BaseState As Object
        Public Property Settings As UserBookSettings
        Public Property Item As UserBookItem
    End Class

    Protected Overrides Function SaveViewState() As Object
        Return New UserListItemState() With {
            .BaseState = MyBase.SaveViewState(),
            .Settings = BookSettings,
            .Item = Item
        }
    End Function

    Protected Overrides Sub LoadViewState(savedState As Object)
        Dim state As UserListItemState = TryCast(savedState, UserListItemState)
        ' If the saved state is not the wrapper, for example when it is Nothing, it is handed to
        ' the base class unchanged.
        Dim baseState As Object = savedState
        If state IsNot Nothing Then
            baseState = state.BaseState
            BookSettings = state.Settings
            Item = state.Item
        End If
        MyBase.LoadViewState(baseState)
        ' Dynamically added controls are not persisted, so the field controls are recreated after
        ' the state is restored.
        LoadItem(BookSettings, Item)
    End Sub

    Private Property Item As UserBookItem

    Private Property BookSettings As UserBookSettings

    Friend Sub LoadItem(settings As UserBookSettings, data As UserBookItem)
        ' Values that are already set, such as those restored from view state, take precedence
        ' over the arguments.
        BookSettings = If(BookSettings, settings)
        Item = If(Item, data)
        If avatar IsNot Nothing Then
            avatar.Visible = BookSettings.DisplayPhoto
            If BookSettings.DisplayPhoto Then
                avatar.UserId = Item.Id
            End If
        End If
        If Not BookSettings.DisplayPhoto AndAlso row IsNot Nothing Then
            row.Attributes.Add("class", "no-image")
        End If
        For Each field As UserBookSettings.UserBookFieldSettings In SelectedFields
            If field.Key.Equals("image", StringComparison.InvariantCultureIgnoreCase) Then
                ' If avatar is Nothing, the null-propagated Visible value counts as False here.
                If avatar?.Visible AndAlso field.Link <> UserBookSettings.UserBookFieldSettings.LinkOptions.None Then
                    avatar.LinkUrl = GetUrl(field, Item)
                End If
            Else
                phFields.Controls.Add(CreateField(field, Item))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Exposes Text through ITextControl, like Label, so SetText can fill all three kinds of
    ''' control the same way.
    ''' </summary>
    Private Class FixedLinkButton
        Inherits LinkButton
        Implements ITextControl

        Private Property ITextControl_Text As String Implements ITextControl.Text
            Get
                Return MyBase.Text
            End Get
            Set(value As String)
                MyBase.Text = value
            End Set
        End Property
    End Class

    Private Class FixedHyperLink
        Inherits HyperLink
        Implements ITextControl

        Private Property ITextControl_Text As String Implements ITextControl.Text
            Get
                Return MyBase.Text
            End Get
            Set(value As String)
                MyBase.Text = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The result is cached per instance. If there are no settings or no fields, nothing is cached
    ''' and an empty array is returned.
    ''' </summary>
    Private _selectedFields As IEnumerable(Of UserBookSettings.UserBookFieldSettings)
    Private ReadOnly Property SelectedFields As IEnumerable(Of UserBookSettings.UserBookFieldSettings)
        Get
            If _selectedFields Is Nothing Then
                If BookSettings?.Fields?.Any() Then
                    _selectedFields = (From f In BookSettings.Fields Where f.DisplayInList Order By f.Order).ToArray()
                End If
            End If
            Return If(_selectedFields, Array.Empty(Of UserBookSettings.UserBookFieldSettings)())
        End Get
    End Property

    Private Function CreateField(fieldDefinition As UserBookSettings.UserBookFieldSettings, fieldData As UserBookItem) As Control
        Dim result As WebControl = Nothing

        ' Config mode overrides the link option: each field becomes an "edit" command button
        ' carrying the item id.
        If BookSettings.InConfigMode Then
            result = New FixedLinkButton() With {
                .CommandArgument = fieldData.Id,
                .CommandName = "edit"
            }
        ElseIf fieldDefinition.Link = UserBookSettings.UserBookFieldSettings.LinkOptions.None Then
            result = New Label()
        Else
            Dim url As String = GetUrl(fieldDefinition, fieldData)
            result = New FixedHyperLink() With {
            .NavigateUrl = url,
            .Target = "wf-userbookdetail",
            .CssClass = $"popup {fieldDefinition.Link.ToString().ToLowerInvariant()}"
            }
        End If

        SetText(fieldDefinition, result, fieldData)
        ' For example, a Details link on key "email" gives "popup details email", and a Label on
        ' key "name" gives "name".
        result.CssClass = $"{If(result.CssClass, String.Empty)} {fieldDefinition.Key}".Trim()

        Return result
    End Function

    Private Function GetUrl(fieldDefinition As UserBookSettings.UserBookFieldSettings, fieldData As UserBookItem) As String
        Dim url As String = String.Empty
        ' Details links pass the book id and item id encrypted in the query string. Any other
        ' non-None option gives a mailto link.
        If fieldDefinition.Link = UserBookSettings.UserBookFieldSettings.LinkOptions.Details Then
            url = $"/WFContent/Modules/UserBook/UserBookDetails.aspx?UBID={Encryption.EncNumber(CType(BookSettings, ModuleSettingsBase(Of UserBookSettings)).Id)}&ID={Encryption.EncNumber(fieldData.Id)}"
        Else
            url = $"mailto:{fieldData.Email}"
        End If
        Return url
    End Function

    Private Sub SetText(fieldDefinition As UserBookSettings.UserBookFieldSettings, ByVal field As ITextControl, fieldData As UserBookItem)
        Dim fieldValue As String = fieldDefinition.ReadValue(fieldData)
        ' Only the value is HTML-encoded. For example, title "Phone:" with value "123" gives
        ' "Phone: 123", and an empty title gives "123".
        field.Text = $"{If(fieldDefinition.Title, String.Empty).Trim()} {HttpUtility.HtmlEncode(If(fieldValue, String.Empty))}".Trim()
    End Sub
End Class
