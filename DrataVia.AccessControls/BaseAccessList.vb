' Maintains an editable list of roles, role groups and users for a web form, exchanged with
' callers as a semicolon-separated string of prefixed ids through SelectedValues. A picker
' selection enters through LoadNewValues, the repeater's delete command and the clear link take
' entries out, and each change ends in BindList. BindList redraws the sorted list, tells every
' picker which ids it must disable and resets the pickers. Configuration and the list itself
' travel across postbacks in a custom view state array. Initialize builds the type filter and
' pushes settings to the pickers only once, guarded by the persisted Initialized flag.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports DrataVia.AccessManagement
Imports DrataVia.Globalization
Imports DrataVia.Objects
Imports DrataVia.Providers
Imports DrataVia.ServerControls

Public Class BaseAccessList
    Inherits AccessControlBase

#Region "Properties"

    Protected WithEvents pnlSearch As UpdatePanel
    ''' <summary>The box around the search panel, which takes its class and size: Mono's UpdatePanel has no Attributes.</summary>
    Protected WithEvents pnlBox As HtmlGenericControl
    Protected WithEvents itemType As RadioButtonList
    Protected WithEvents selectUser As UserPicker
    Protected WithEvents selectRole As RolePicker
    Protected WithEvents selectRoleGroup As RoleGroupPicker
    Protected WithEvents itemsContainer As HtmlGenericControl
    Protected WithEvents rptAccessList As Repeater
    Protected WithEvents lblEmpty As Label
    Protected WithEvents lnkClear As LinkButton

#End Region

#Region "Fields"

    ''' <summary>
    ''' One entry of the access list: the full prefixed token, the display name and its kind. It is
    ''' marked Serializable because the whole list is stored in view state by SaveViewState.
    ''' </summary>
    <Serializable>
    Private Class ListContent
        Public ItemAccessType As ListItemType
        Public ListValue As String
        Public ListName As String
    End Class

    ''' <summary>
    ''' This private enum shadows System.Web.UI.WebControls.ListItemType inside the class, which is
    ''' why rptAccessList_ItemDataBound must name the repeater's enum by its full namespace.
    ''' </summary>
    Private Enum ListItemType As Short
        Role = 0
        RoleGroup = 1
        User = 2
    End Enum

    ''' <summary>
    ''' The working list behind the repeater and SelectedValues. It is replaced rather than cleared
    ''' on reset, and it is restored from view state on postback.
    ''' </summary>
    Private _accessList As New List(Of ListContent)
    ''' <summary>
    ''' Each prefix is the provider's format with an empty value substituted: with a format such as
    ''' "u{0}" the prefix is "u". A blank prefix means ids of that kind are written without one, and
    ''' GetAccessItemType and GetAccessItemValue rely on that.
    ''' </summary>
    Private _userPrefix As String = String.Format(Security.GetUserFormat(), String.Empty)
    Private _roleGroupPrefix As String = String.Format(Security.GetRoleGroupFormat(), String.Empty)
    Private _rolePrefix As String = String.Format(Security.GetRoleFormat(), String.Empty)

    Private _Owner As Integer
    Private _AdmMode As Boolean
    Private _IncludeGlobal As Boolean
    Private _MaxResults As Integer
    Private _EnableUser As Boolean
    Private _EnableRole As Boolean
    Private _EnableRoleGroup As Boolean
    Private _DisableItems As String
    Private _CSSClass As String
    Private _Width As Unit
    Private _Height As Unit
    Private _AdvView As Boolean
    Private _EmptyMessage As String
    Private _Initialized As Boolean

#End Region

    Public Sub New()
        Initialized = False
    End Sub

#Region "Properties"

    Public Overrides Property Owner As Integer
        Get
            Return _Owner
        End Get
        Set(value As Integer)
            _Owner = value
        End Set
    End Property

    Public Overrides Property AdmMode As Boolean
        Get
            Return _AdmMode
        End Get
        Set(value As Boolean)
            _AdmMode = value
        End Set
    End Property

    Public Overrides Property IncludeGlobal As Boolean
        Get
            Return _IncludeGlobal
        End Get
        Set(value As Boolean)
            _IncludeGlobal = value
        End Set
    End Property

    Public Overrides Property MaxResults As Integer
        Get
            Return _MaxResults
        End Get
        Set(value As Integer)
            _MaxResults = value
        End Set
    End Property

    Public Overrides Property EnableUser As Boolean
        Get
            Return _EnableUser
        End Get
        Set(value As Boolean)
            _EnableUser = value
        End Set
    End Property

    Public Overrides Property EnableRole As Boolean
        Get
            Return _EnableRole
        End Get
        Set(value As Boolean)
            _EnableRole = value
        End Set
    End Property

    Public Overrides Property EnableRoleGroup As Boolean
        Get
            Return _EnableRoleGroup
        End Get
        Set(value As Boolean)
            _EnableRoleGroup = value
        End Set
    End Property

    Public Overrides Property DisableItems As String
        Get
            Return _DisableItems
        End Get
        Set(value As String)
            _DisableItems = value
        End Set
    End Property

    Public Overrides Property CSSClass As String
        Get
            Return _CSSClass
        End Get
        Set(value As String)
            _CSSClass = value
        End Set
    End Property

    Public Overrides Property Width As Unit
        Get
            Return _Width
        End Get
        Set(value As Unit)
            _Width = value
        End Set
    End Property

    Public Overrides Property Height As Unit
        Get
            Return _Height
        End Get
        Set(value As Unit)
            _Height = value
        End Set
    End Property

    Public Overrides Property AdvView As Boolean
        Get
            Return _AdvView
        End Get
        Set(value As Boolean)
            _AdvView = value
        End Set
    End Property

    Public Overrides Property EmptyMessage As String
        Get
            Return _EmptyMessage
        End Get
        Set(value As String)
            _EmptyMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Set by Initialize and persisted in view state, so a postback does not add the filter items a
    ''' second time.
    ''' </summary>
    Public Property Initialized As Boolean
        Get
            Return _Initialized
        End Get
        Set(value As Boolean)
            _Initialized = value
        End Set
    End Property

    Public Overrides Property SelectedValues As String
        Get
            Dim valuesBuilder As New StringBuilder
            For Each item In _accessList
                valuesBuilder.AppendFormat("{0};", item.ListValue)
            Next
            Return valuesBuilder.ToString()
        End Get
        Set(value As String)
            _accessList = New List(Of ListContent)

            If Not String.IsNullOrWhiteSpace(value) Then
                Dim values As New List(Of String)
                ' Blank pieces from trailing or doubled semicolons are skipped below. A non-blank
                ' token that has no numeric id after its prefix makes CInt in GetAccessItemValue
                ' throw.
                values.AddRange(value.Split(";"c))
                For i = 0 To values.Count - 1
                    If Not String.IsNullOrWhiteSpace(values(i)) Then
                        Dim itemType = GetAccessItemType(values(i))

                        Select Case itemType

                            Case ListItemType.Role

                                Dim roleInfo = RoleManager.RoleManagement.GetRole(
                                    GetAccessItemValue(ListItemType.Role, values(i)))
                                If roleInfo Is Nothing Then
                                    Continue For
                                End If

                                _accessList.Add(New ListContent() With {
                                    .ListValue = values(i),
                                    .ListName = GetRoleName(roleInfo),
                                    .ItemAccessType = ListItemType.Role
                                })

                            Case ListItemType.RoleGroup

                                Dim roleGroupInfo = RoleManager.RoleGroupManagement.GetRoleGroup(
                                    GetAccessItemValue(ListItemType.RoleGroup, values(i)))
                                If roleGroupInfo Is Nothing Then
                                    Continue For
                                End If

                                _accessList.Add(New ListContent() With {
                                    .ListValue = values(i),
                                    .ListName = GetRoleGroupName(roleGroupInfo),
                                    .ItemAccessType = ListItemType.RoleGroup
                                })

                            Case ListItemType.User

                                Dim userInfo As User = UserManager.GetUser(CStr(GetAccessItemValue(ListItemType.User, values(i))), False)
                                If userInfo Is Nothing Then
                                    Continue For
                                End If

                                _accessList.Add(New ListContent() With {
                                    .ListValue = values(i),
                                    .ListName = userInfo.FullName,
                                    .ItemAccessType = ListItemType.User
                                })

                        End Select
                    End If
                Next
            Else

                _accessList = New List(Of ListContent)

            End If

            ' Redraws the list and refreshes the pickers' disabled ids, so the new value shows
            ' right away.
            BindList()
        End Set
    End Property

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Owner -1 marks a role without an owner and shows the plain name. Otherwise the owner name is
    ''' added in brackets, giving "Editors [Sales]" for example. If the owner cannot be found, the
    ''' plain name is used.
    ''' </summary>
    Private Function GetRoleName(roleInfo As Interfaces.IRole) As String
        If roleInfo.Owner = -1 Then
            Return roleInfo.Name
        End If

        Dim owner As Owner = OwnerManager.GetOwner(roleInfo.Owner)

        If owner IsNot Nothing Then

            Return String.Format("{0} [{1}]", roleInfo.Name, owner.Name)

        End If

        Return roleInfo.Name
    End Function

    ''' <summary>
    ''' Same naming rule as GetRoleName, applied to role groups.
    ''' </summary>
    Private Function GetRoleGroupName(roleGroupInfo As Interfaces.IRoleGroup) As String
        If roleGroupInfo.Owner = -1 Then
            Return roleGroupInfo.Name
        End If

        Dim owner As Owner = OwnerManager.GetOwner(roleGroupInfo.Owner)

        If owner IsNot Nothing Then

            Return String.Format("{0} [{1}]", roleGroupInfo.Name, owner.Name)

        End If

        Return roleGroupInfo.Name
    End Function

    ''' <summary>
    ''' Reads back the array written by SaveViewState. The slots must stay in step with it, because
    ''' each value is cast to its expected type by position. Slot 0 holds the base control's own
    ''' state.
    ''' </summary>
    Protected Overrides Sub LoadViewState(savedState As Object)

        Dim returnValues() = CType(savedState, Object())

        _Initialized = CBool(returnValues(1))
        _AdmMode = CBool(returnValues(2))
        _CSSClass = CStr(returnValues(3))
        _DisableItems = CStr(returnValues(4))
        _EnableRole = CBool(returnValues(5))
        _EnableRoleGroup = CBool(returnValues(6))
        _EnableUser = CBool(returnValues(7))
        _Height = CType(returnValues(8), Unit)
        _IncludeGlobal = CBool(returnValues(9))
        _MaxResults = CInt(returnValues(10))
        _Owner = CInt(returnValues(11))
        _Width = CType(returnValues(12), Unit)
        _accessList = CType(returnValues(13), List(Of ListContent))
        _EmptyMessage = CStr(returnValues(14))

        MyBase.LoadViewState(returnValues(0))

    End Sub

    Protected Overrides Function SaveViewState() As Object

        ' Declares sixteen slots, indices 0 through 15. Any slot added here needs a matching read
        ' in LoadViewState.
        Dim stateValues(15)

        stateValues(0) = MyBase.SaveViewState()
        stateValues(1) = _Initialized
        stateValues(2) = _AdmMode
        stateValues(3) = _CSSClass
        stateValues(4) = _DisableItems
        stateValues(5) = _EnableRole
        stateValues(6) = _EnableRoleGroup
        stateValues(7) = _EnableUser
        stateValues(8) = _Height
        stateValues(9) = _IncludeGlobal
        stateValues(10) = _MaxResults
        stateValues(11) = _Owner
        stateValues(12) = _Width
        stateValues(13) = _accessList
        stateValues(14) = _EmptyMessage

        Return stateValues

    End Function

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Runs only on the first call for this control's lifetime across postbacks. SetFilterOptions
    ''' must come before SetFilterList, because SetFilterList reads the selection it makes.
    ''' SetChildrenConfig passes owner, scope and result limits to the pickers before their disabled
    ''' ids are set.
    ''' </summary>
    Public Overrides Sub Initialize()

        If Not Initialized Then

            Initialized = True

            SetFilterOptions()
            SetFilterList()
            SetChildrenConfig()
            SetChildDisabledValues()

            ShowEmptyMessage()

            lnkClear.Text = Glossary.GetText("removeall", Nothing)
            lnkClear.ToolTip = Glossary.GetText("removeall", Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Empties the list and rebinds, which also clears the pickers' disabled ids that came from the
    ''' list and shows the empty message.
    ''' </summary>
    Public Overrides Sub ClearSelection()

        _accessList = New List(Of ListContent)
        BindList()

    End Sub

#End Region

#Region "Control events"

    ''' <summary>
    ''' Setup runs only on the first request, while layout attributes are applied on every request,
    ''' postbacks included.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        If Not IsPostBack Then
            Initialize()
        End If

        AddPageScripts()

    End Sub

    Private Sub ProcessTranslations()


    End Sub

    ''' <summary>
    ''' Gives the outer box the "wfbal" class plus any CSSClass. Width maps to width and Height to
    ''' max-height. The item area is given the height less 100 pixels when Height is in pixels, so
    ''' 300px yields 200px. Any other unit, or no height at all, uses a fixed 200px.
    ''' </summary>
    Private Sub AddPageScripts()

        pnlBox.Attributes("class") = "wfbal " & If(CSSClass, String.Empty)

        If Not (Width.IsEmpty AndAlso Height.IsEmpty) Then

            Dim sYle As New StringBuilder()
            If Not Width.IsEmpty Then
                sYle.AppendFormat("width:{0};", Width.ToString())
            End If
            If Not Height.IsEmpty Then
                sYle.AppendFormat("max-height:{0};", Height.ToString())
            End If
            If sYle.Length > 0 Then
                pnlBox.Attributes("style") = sYle.ToString()
            End If

        End If

        If itemsContainer IsNot Nothing Then

            If Not Height.IsEmpty Then
                If Height.Type = UnitType.Pixel Then
                    itemsContainer.Attributes("style") = String.Format("max-height:{0}", Unit.Pixel(CInt(Height.Value) - 100).ToString())
                Else
                    itemsContainer.Attributes("style") = "max-height:200px"
                End If
            Else
                itemsContainer.Attributes("style") = "max-height:200px"
            End If

        End If

    End Sub

    ''' <summary>
    ''' Copies this control's owner, global scope and result limit to the pickers. AdmMode goes only
    ''' to the role and role group pickers.
    ''' </summary>
    Private Sub SetChildrenConfig()

        selectRole.AdmMode = AdmMode
        selectRoleGroup.AdmMode = AdmMode
        selectRole.Owner = Owner
        selectRoleGroup.Owner = Owner
        selectUser.Owner = Owner
        selectRole.IncludeGlobal = IncludeGlobal
        selectRoleGroup.IncludeGlobal = IncludeGlobal
        selectUser.IncludeGlobal = IncludeGlobal
        selectRole.MaxResults = MaxResults
        selectRoleGroup.MaxResults = MaxResults
        selectUser.MaxResults = MaxResults

    End Sub

#End Region

#Region "Search zone controls handlers"

    Private Sub itemType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles itemType.SelectedIndexChanged
        SetFilterList()
    End Sub

    ''' <summary>
    ''' Shows only the picker that matches the selected kind. Any value other than "ROLEGROUP" or
    ''' "USER", including "ROLE" and an empty selection, shows the role picker.
    ''' </summary>
    Private Sub SetFilterList()

        Select Case itemType.SelectedValue

            Case "ROLEGROUP"
                selectRoleGroup.Visible = True
                selectUser.Visible = False
                selectRole.Visible = False
            Case "USER"
                selectRoleGroup.Visible = False
                selectUser.Visible = True
                selectRole.Visible = False
            Case Else
                selectRoleGroup.Visible = False
                selectUser.Visible = False
                selectRole.Visible = True
        End Select

    End Sub

    ''' <summary>
    ''' Each picker reports a raw id, which is wrapped in its kind's format so that list tokens
    ''' match the form that SelectedValues reads and writes.
    ''' </summary>
    Private Sub selectRole_SelectedIndexChanged(sender As Object, newText As String, newValue As String) Handles selectRole.SelectedIndexChanged
        LoadNewValues(newText, String.Format(Security.GetRoleFormat(), newValue), ListItemType.Role)
    End Sub

    Private Sub selectRoleGroup_SelectedIndexChanged(sender As Object, newText As String, newValue As String) Handles selectRoleGroup.SelectedIndexChanged
        LoadNewValues(newText, String.Format(Security.GetRoleGroupFormat(), newValue), ListItemType.RoleGroup)
    End Sub

    Private Sub selectUser_SelectedIndexChanged(sender As Object, newText As String, newValue As String) Handles selectUser.SelectedIndexChanged
        LoadNewValues(newText, String.Format(Security.GetUserFormat(), newValue), ListItemType.User)
    End Sub

    ''' <summary>
    ''' Ignores blank values and ones that are only a 0 id. The pattern is case-insensitive and
    ''' trims spaces, so "0", "u0" and " P0 " are rejected while "u10" is accepted. A token already
    ''' in the list is ignored, so the same item never appears twice through this path.
    ''' </summary>
    Private Sub LoadNewValues(newText As String, newValue As String, accessType As ListItemType)

        If Not String.IsNullOrWhiteSpace(newValue) AndAlso Not Regex.IsMatch(newValue, "(?is)^\s*[up]{0,1}0\s*$") Then

            If _accessList.Where(Function(m As ListContent) m.ListValue = newValue).Any() Then
                Exit Sub
            End If

            _accessList.Add(New ListContent() With {.ListName = newText, .ListValue = newValue, .ItemAccessType = accessType})

            BindList()

        End If

    End Sub

#End Region

#Region "Filter zone"

    ''' <summary>
    ''' Falls back to role selection when no kind is enabled. Items are added in the order users,
    ''' roles, role groups. With a single kind, the radio list is hidden and that item is selected.
    ''' Otherwise ROLE is preferred, then USER. For example, with users and role groups enabled,
    ''' USER is selected.
    ''' </summary>
    Private Sub SetFilterOptions()

        If Not (EnableRoleGroup Or EnableRole Or EnableUser) Then
            EnableRole = True
        End If

        If EnableUser Then
            itemType.Items.Add(New ListItem(Glossary.GetText("users", Nothing), "USER"))
        End If

        If EnableRole Then
            itemType.Items.Add(New ListItem(Glossary.GetText("roles", Nothing), "ROLE"))
        End If

        If EnableRoleGroup Then
            itemType.Items.Add(New ListItem(Glossary.GetText("rolegroups", Nothing), "ROLEGROUP"))
        End If

        ' Clears any selection before choosing the default, so only one item ends up selected.
        itemType.ClearSelection()

        itemType.Visible = True

        If itemType.Items.Count = 1 Then
            itemType.SelectedIndex = 0
            itemType.Visible = False
            Exit Sub
        End If

        If itemType.Items.FindByValue("ROLE") IsNot Nothing Then
            itemType.Items.FindByValue("ROLE").Selected = True
            Exit Sub
        End If

        If itemType.Items.FindByValue("USER") IsNot Nothing Then
            itemType.Items.FindByValue("USER").Selected = True
            Exit Sub
        End If

        itemType.SelectedIndex = 0

    End Sub

#End Region

#Region "Access list zone"

#Region "List"

    ''' <summary>
    ''' Sorts a projection of the list by display name for display only, so _accessList keeps its
    ''' insertion order and SelectedValues does too.
    ''' </summary>
    Private Sub BindList()

        rptAccessList.DataSource = _accessList.Select(Function(k) k).OrderBy(Function(sk) sk.ListName)
        rptAccessList.DataBind()

        ' Recomputed on every bind so the pickers cannot offer an item that was just added, and
        ' offer again one that was just removed.
        SetChildDisabledValues()

        ' Resets all three pickers after a change so the previous choice is not left in the search
        ' box.
        selectRole.Reset()
        selectRoleGroup.Reset()
        selectUser.Reset()

        ' ShowEmptyMessage only ever turns the label on, so this branch must hide it once items
        ' exist.
        If rptAccessList.Items.Count = 0 Then

            ShowEmptyMessage()

        Else

            lblEmpty.Visible = False

        End If

    End Sub

    ''' <summary>
    ''' Builds one semicolon-separated list of numeric ids per kind, for example "3;7;" for roles 3
    ''' and 7. It draws on the current entries and on the DisableItems setting, and gives each list
    ''' to the matching picker.
    ''' </summary>
    Private Sub SetChildDisabledValues()

        Dim disabledUser As New StringBuilder()
        Dim disabledRole As New StringBuilder()
        Dim disabledRoleGroup As New StringBuilder()

        If _accessList IsNot Nothing Then
            For Each item In _accessList
                Select Case item.ItemAccessType

                    Case ListItemType.Role

                        disabledRole.AppendFormat("{0};", GetAccessItemValue(ListItemType.Role, item.ListValue))

                    Case ListItemType.RoleGroup

                        disabledRoleGroup.AppendFormat("{0};", GetAccessItemValue(ListItemType.RoleGroup, item.ListValue))

                    Case ListItemType.User

                        disabledUser.AppendFormat("{0};", GetAccessItemValue(ListItemType.User, item.ListValue))

                End Select
            Next
        End If

        ' DisableItems uses the same prefixed token format as SelectedValues, and each token is
        ' routed to its kind by prefix.
        If Not String.IsNullOrWhiteSpace(DisableItems) Then

            Dim values As New List(Of String)
            values.AddRange(DisableItems.Split(";"c))

            For i = 0 To values.Count - 1
                If Not String.IsNullOrWhiteSpace(values(i)) Then
                    Select Case GetAccessItemType(values(i))

                        Case ListItemType.Role

                            disabledRole.AppendFormat("{0};", GetAccessItemValue(ListItemType.Role, values(i)))
                            Continue For

                        Case ListItemType.RoleGroup

                            disabledRoleGroup.AppendFormat("{0};", GetAccessItemValue(ListItemType.RoleGroup, values(i)))
                            Continue For

                        Case ListItemType.User

                            disabledUser.AppendFormat("{0};", GetAccessItemValue(ListItemType.User, values(i)))
                            Continue For
                    End Select
                End If
            Next
        End If

        selectUser.DisableItems = disabledUser.ToString()
        selectRole.DisableItems = disabledRole.ToString()
        selectRoleGroup.DisableItems = disabledRoleGroup.ToString()

    End Sub

    ''' <summary>
    ''' Chooses the label text: the "noaccess" glossary text when EmptyMessage is blank, the
    ''' "norestriction" glossary text when EmptyMessage equals that word in any case, and otherwise
    ''' the custom text as given.
    ''' </summary>
    Private Sub ShowEmptyMessage()

        If rptAccessList.Items Is Nothing OrElse rptAccessList.Items.Count <= 0 Then

            If String.IsNullOrWhiteSpace(EmptyMessage) Then
                ' Show default message
                lblEmpty.Text = Glossary.GetText("noaccess", Nothing)

            ElseIf EmptyMessage.ToLower = "norestriction" Then
                ' No restriction default message
                lblEmpty.Text = Glossary.GetText("norestriction", Nothing)

            Else
                '  Display custom message
                lblEmpty.Text = EmptyMessage
            End If
            lblEmpty.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' The command argument is the token set in rptAccessList_ItemDataBound. Only the first entry
    ''' with that token is removed, and the list is redrawn only if one was found.
    ''' </summary>
    Private Sub rptAccessList_ItemCommand(source As Object, e As RepeaterCommandEventArgs) Handles rptAccessList.ItemCommand

        Select Case e.CommandName

            Case "DELETE"

                Dim itemInfo As ListContent = (From m As ListContent In _accessList
                                               Where m.ListValue = CStr(e.CommandArgument)).FirstOrDefault()
                If itemInfo IsNot Nothing Then

                    _accessList.Remove(itemInfo)

                    BindList()

                End If

        End Select

    End Sub

    Private Sub rptAccessList_ItemDataBound(sender As Object, e As RepeaterItemEventArgs) Handles rptAccessList.ItemDataBound

        ' Header, footer and separator rows carry no data item, so only data rows are filled.
        If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.AlternatingItem OrElse
           e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Item Then

            Dim itemInfo As ListContent = CType(e.Item.DataItem, ListContent)

            ' The item template must contain the itemName label and the lnkDelete link, because
            ' both are cast without a null check. The aclId hidden field is optional.
            Dim lbl As Label = CType(e.Item.FindControl("itemName"), Label)

            ' Display names are HTML-encoded before they reach the page.
            lbl.Text = System.Web.HttpUtility.HtmlEncode(itemInfo.ListName)
            lbl.CssClass = GetCss(itemInfo.ItemAccessType)

            Dim hidItem As HiddenField = TryCast(e.Item.FindControl("aclId"), HiddenField)

            If hidItem IsNot Nothing Then
                hidItem.Value = String.Format("{0}", itemInfo.ListValue)
            End If

            Dim lnkDel As LinkButton = CType(e.Item.FindControl("lnkDelete"), LinkButton)

            lnkDel.CommandName = "DELETE"
            lnkDel.CommandArgument = itemInfo.ListValue
            lnkDel.Text = Glossary.GetText("remove", Nothing)
            lnkDel.ToolTip = lnkDel.Text

        End If

    End Sub

    ''' <summary>
    ''' Returns the CSS classes that style a row by its kind, and an empty string for any other
    ''' value.
    ''' </summary>
    Private Function GetCss(accessType As ListItemType) As String

        Select Case accessType

            Case ListItemType.Role
                Return "wfacl-item wfacl-role"

            Case ListItemType.RoleGroup
                Return "wfacl-item wfacl-rolegroup"

            Case ListItemType.User
                Return "wfacl-item wfacl-user"

        End Select

        Return String.Empty

    End Function

    ''' <summary>
    ''' Checks prefixes in the order user, role group, role, against the lowercased token. When
    ''' nothing matches, the token is taken as the kind whose prefix is blank, checked in the order
    ''' role, user, role group. With all prefixes set and no match, it throws.
    ''' </summary>
    Private Function GetAccessItemType(testedItem As String) As ListItemType

        If Not String.IsNullOrWhiteSpace(_userPrefix) AndAlso testedItem.ToLower().StartsWith(_userPrefix) Then
            Return ListItemType.User
        End If

        If Not String.IsNullOrWhiteSpace(_roleGroupPrefix) AndAlso testedItem.ToLower().StartsWith(_roleGroupPrefix) Then
            Return ListItemType.RoleGroup
        End If

        If Not String.IsNullOrWhiteSpace(_rolePrefix) AndAlso testedItem.ToLower().StartsWith(_rolePrefix) Then
            Return ListItemType.Role
        End If

        If String.IsNullOrWhiteSpace(_rolePrefix) Then
            Return ListItemType.Role
        End If

        If String.IsNullOrWhiteSpace(_userPrefix) Then
            Return ListItemType.User
        End If

        If String.IsNullOrWhiteSpace(_roleGroupPrefix) Then
            Return ListItemType.RoleGroup
        End If

        Throw New Exception("ItemAccessType not defined ! Check provider configuration")

    End Function

    ''' <summary>
    ''' Lowercases the token and removes every occurrence of the kind's prefix before converting to
    ''' an integer. With prefix "r", "R12" becomes "r12", then "12", then 12. A leftover non-numeric
    ''' text makes CInt throw. A kind outside the three cases returns 0.
    ''' </summary>
    Private Function GetAccessItemValue(accessItemType As ListItemType, fullValue As String) As Integer

        Select Case accessItemType

            Case ListItemType.Role

                If Not String.IsNullOrWhiteSpace(_rolePrefix) Then

                    Return CInt(fullValue.ToLower().Replace(_rolePrefix, String.Empty))

                Else

                    Return CInt(fullValue)

                End If

            Case ListItemType.RoleGroup

                If Not String.IsNullOrWhiteSpace(_roleGroupPrefix) Then

                    Return CInt(fullValue.ToLower().Replace(_roleGroupPrefix, String.Empty))

                Else

                    Return CInt(fullValue)

                End If

            Case ListItemType.User

                If Not String.IsNullOrWhiteSpace(_userPrefix) Then

                    Return CInt(fullValue.ToLower().Replace(_userPrefix, String.Empty))

                Else

                    Return CInt(fullValue)

                End If

        End Select

        Return 0

    End Function

#End Region

#Region "Footer"

    ''' <summary>
    ''' Same effect as ClearSelection: the list is emptied, the pickers' disabled ids are rebuilt
    ''' and the empty message appears.
    ''' </summary>
    Private Sub lnkClear_Click(sender As Object, e As EventArgs) Handles lnkClear.Click

        _accessList = New List(Of ListContent)
        BindList()

    End Sub

#End Region

#End Region

End Class
