' A web user control for building a list of access entries: users, groups, profiles and context
' values. A search fills lstRefused with matching users, groups and profiles. The add and remove
' buttons move entries between lstRefused and lstAccepted, and adding also takes the entry chosen
' in ddlContext. SelectedValues turns lstAccepted into a semicolon-separated string, or rebuilds
' it from one. A prefix on each value marks its kind: "u" for users, "p" for profiles and "%" for
' contexts, while groups have no prefix.
#Region "Usings"

Imports DrataVia.AccessManagement
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.Management
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.Objects.Interfaces
Imports DrataVia.ValdaRex.PortalCore
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.ValueObjects.Interfaces
Imports DrataVia.WebControls
Imports DrataVia.ServerControls
Imports DrataVia.Library
#End Region


Namespace WFWorkflow.Modules.UI
Public Class LorvavexContextAccessList
    Inherits System.Web.UI.UserControl

#Region "Properties"

#Region "Interface Controls"

    ''' <summary>
    ''' Initialize only ever sets the matching chkType item to enabled when these are True. False
    ''' leaves the item as the markup declares it.
    ''' </summary>
    Public Property EnableUsers As Boolean
    Public Property EnableGroups As Boolean
    Public Property EnableProfiles As Boolean

    ''' <summary>
    ''' When True, Initialize pre-ticks the matching chkType item, so ListSearch includes that kind
    ''' by default.
    ''' </summary>
    Public Property CheckUsers As Boolean
    Public Property CheckGroups As Boolean
    Public Property CheckProfiles As Boolean

    ''' <summary>
    ''' This is the search result cap. Initialize and ListSearch replace a value below 1 with 20.
    ''' </summary>
    Public Property MaxResult As Integer
    ''' <summary>
    ''' When this is below 1, ListContexts adds only the placeholder, so no contexts can be chosen.
    ''' </summary>
    Public Property ProcessId As Integer
    ''' <summary>
    ''' This is a plain property, so it guards against a second Initialize only within the same
    ''' request.
    ''' </summary>
    Private Property Initialized As Boolean
#End Region

#End Region

    ''' <summary>
    ''' The getter joins every accepted value with a trailing ";". For example, items "u5", "12" and
    ''' "p3" give "u5;12;p3;". An empty list gives an empty string.
    ''' </summary>
    Public Property SelectedValues As String
        Get
            If Me.lstAccepted.Items.Count < 1 Then Return String.Empty
            Dim out As String = String.Empty
            For i As Integer = 0 To Me.lstAccepted.Items.Count - 1
                out &= Me.lstAccepted.Items(i).Value & ";"
            Next
            Return out
        End Get
        Set(value As String)
            ' The setter fills ddlContext first if it is empty, because "%" values are resolved
            ' against its items.
            Me.lstAccepted.Items.Clear()
            If Me.ddlContext.Items.Count < 1 Then ListContexts()

            If String.IsNullOrWhiteSpace(value) = False Then
                ' A trailing ";" from the getter yields an empty last piece, which the whitespace
                ' check skips.
                Dim XVUsers As String() = value.Split(";"c)

                For i As Integer = 0 To XVUsers.Count - 1
                    If String.IsNullOrWhiteSpace(XVUsers(i)) Then Continue For
                    ' Prefixes are tested in order "u", "p", "%". Any other piece is parsed with
                    ' CInt as a group id. Replace strips every "u" or "p" in the piece, not only
                    ' the first character.
                    If XVUsers(i).StartsWith("u") Then
                        Dim up As DrataVia.Objects.Interfaces.IUserInfo = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.FindUser("Id", XVUsers(i).Replace("u", String.Empty))
                        Me.lstAccepted.Items.Add(New ListItem(Text:=("<u>" & up.FullName), Value:=("u" & up.Id.ToString)))
                    ElseIf XVUsers(i).StartsWith("p") Then
                        Dim prof As DrataVia.Objects.Interfaces.IRoleGroup = RoleManager.RoleGroupManagement.GetRoleGroup(CInt(XVUsers(i).Replace("p", String.Empty)))
                        Me.lstAccepted.Items.Add(New ListItem(Text:=("<p>" & prof.Name), Value:=("p" & prof.Id.ToString)))
                    ElseIf XVUsers(i).StartsWith("%") Then
                        'Contexto
                        Dim itemUP As ListItem = Me.ddlContext.Items.FindByValue(XVUsers(i))
                        ' A context value that is not among ddlContext's items is skipped, so it
                        ' never reaches lstAccepted.
                        If itemUP IsNot Nothing Then
                            Me.lstAccepted.Items.Add(New ListItem(itemUP.Text, itemUP.Value))
                            Continue For
                        End If
                    Else
                        ' Groups carry a bare numeric id as their value, which is why the final
                        ' Else treats unprefixed pieces as groups.
                        Dim regra As DrataVia.Objects.Interfaces.IRole = RoleManager.RoleManagement.GetRole(CInt(XVUsers(i)))
                        Me.lstAccepted.Items.Add(New ListItem(Text:=("<g>" & regra.Name), Value:=regra.Id.ToString))
                    End If
                Next

            End If
        End Set
    End Property

#Region "Page Events"

    ''' <summary>
    ''' Texts and initial settings are applied only on the first request.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Me.Page.IsPostBack = False Then
            TrataRegionalizacao()
            If Not Initialized Then Initialize()
        End If
    End Sub

#Region "Interface Controls"

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ListSearch()
    End Sub

    'Add todos itens
    Protected Sub btnAddAll_Click(sender As Object, e As EventArgs) Handles btnAddAll.Click
        AddItems(True)
    End Sub
    'Add intens selecionados
    Protected Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        AddItems(False)
    End Sub

    'Remove itens selecionados
    Protected Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        RemoveItems(False)
    End Sub
    'Remove todos itens
    Protected Sub btnRemoveAll_Click(sender As Object, e As EventArgs) Handles btnRemoveAll.Click
        RemoveItems(True)
    End Sub

#End Region

#End Region

#Region "Methods"


#Region "Regionalization"

    ''' <summary>
    ''' This overwrites the captions of chkType items 0, 1 and 2. The list needs at least three
    ''' items, in the order users, groups, profiles, which is the order ListSearch also relies on.
    ''' </summary>
    Private Sub TrataRegionalizacao()
        'Processar dados para tela de pesquisa
        Me.btnSearch.Text = "Buscar"
        Me.chkType.Items(0).Text = "Usuários"
        Me.chkType.Items(1).Text = "Grupos"
        Me.chkType.Items(2).Text = "Perfis"
    End Sub
#End Region

#Region "Initialization"
    Public Sub Initialize()

        If Me.EnableGroups Then Me.chkType.Items(1).Enabled = True
        If Me.CheckGroups Then Me.chkType.Items(1).Selected = True

        If Me.EnableProfiles Then Me.chkType.Items(2).Enabled = True
        If Me.CheckProfiles Then Me.chkType.Items(2).Selected = True

        If Me.EnableUsers Then Me.chkType.Items(0).Enabled = True
        If Me.CheckUsers Then Me.chkType.Items(0).Selected = True


        ' A value of zero or less falls back to 20; ListSearch applies the same fallback on postbacks.
        If MaxResult < 1 Then MaxResult = 20

        ' This fills the context dropdown using ProcessId, so ProcessId must be set before the
        ' first load.
        ListContexts()
        'Processar dados para tela de escolha

        Initialized = True

    End Sub

    ''' <summary>
    ''' The dropdown starts with a placeholder whose value is empty; AddItems and the setter treat
    ''' an empty value as no context. Entries then come from three sources, labelled "Lorvavex - ",
    ''' "Kingu - " and "Atv - " in that order. Each entry shows its key and uses the dictionary
    ''' value as its item value.
    ''' </summary>
    Private Sub ListContexts()
        'Buscar do Kingu

        Me.ddlContext.Items.Clear()
        Me.ddlContext.Items.Add(New ListItem("Selecione Contexto", String.Empty))

        ' Without a process the dropdown is left holding only the placeholder.
        If Me.ProcessId < 1 Then Exit Sub

        Dim dic As Dictionary(Of String, String) = Services.Tools.ListContext

        For Each chave As String In dic.Keys
            Me.ddlContext.Items.Add(New ListItem("Lorvavex - " & chave, dic(chave)))
        Next

        dic = DrataVia.ValdaRex.Management.Context.List

        For Each chave As String In dic.Keys
            Me.ddlContext.Items.Add(New ListItem("Kingu - " & chave, dic(chave)))
        Next

        dic = Services.Tools.ListDataValues(Me.ProcessId)

        ' Only the process-specific source is checked for Nothing; with no data values the first
        ' two sources still remain.
        If dic Is Nothing Then Exit Sub

        For Each chave As String In dic.Keys
            Me.ddlContext.Items.Add(New ListItem("Atv - " & chave, dic(chave)))
        Next

    End Sub

#End Region

#Region "Search List"

    ''' <summary>
    ''' Search results are gathered in the order users, groups, profiles. Each kind is sorted by
    ''' name and matched against the pattern "%text%", so an empty search box gives "%%". lstRefused
    ''' is cleared first, so each search replaces the previous results.
    ''' </summary>
    Private Sub ListSearch()

        'Buscar usuários, grupos e perfis
        Me.lstRefused.Items.Clear()
        Dim words As String = Me.txtName.Text
        Dim XVItens As List(Of ListItem) = New List(Of ListItem)
        If Me.chkType.Items(0).Selected Then 'Usuários
            Dim sortCriteria As List(Of DrataVia.DataMapper.DMPAttributes.Interfaces.ISortCriteria) = DrataVia.DataMapper.Sort.CreateSortList("FullName", True)
            Dim filter As DrataVia.DataMapper.DMPAttributes.FilterItem = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("FullName", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.InList, String.Format("%{0}%", words), True))
            Dim Users As IEnumerable(Of DrataVia.Objects.Interfaces.IUserInfo) = DrataVia.AccessManagement.AdvancedManagement.UserInfoManager.ListUsers(sortCriteria, filter, 0, 0, Nothing, True)
            If Users IsNot Nothing AndAlso Users.Any Then
                For i As Integer = 0 To Users.Count - 1
                    XVItens.Add(New ListItem(Text:=("<u>" & Users(i).FullName), Value:=("u" & Users(i).Id.ToString)))
                Next
            End If
        End If
        If Me.chkType.Items(1).Selected Then 'Grupos
            Dim sortCriteria As List(Of DrataVia.DataMapper.DMPAttributes.Interfaces.ISortCriteria) = DrataVia.DataMapper.Sort.CreateSortList("Name", True)
            Dim filter As DrataVia.DataMapper.DMPAttributes.FilterItem = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Name", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.InList, String.Format("%{0}%", words), True))
            Dim roles As IEnumerable(Of DrataVia.Objects.Interfaces.IRole) = RoleManager.RoleManagement.ListRoles(sortCriteria, filter, 0, 0, Nothing)
            If roles IsNot Nothing AndAlso roles.Any Then
                For i As Integer = 0 To roles.Count - 1
                    XVItens.Add(New ListItem(("<g>" & roles(i).Name), roles(i).Id.ToString))
                Next
            End If
        End If
        If Me.chkType.Items(2).Selected Then 'Perfis
            Dim sortCriteria As List(Of DrataVia.DataMapper.DMPAttributes.Interfaces.ISortCriteria) = DrataVia.DataMapper.Sort.CreateSortList("Name", True)
            Dim filter As DrataVia.DataMapper.DMPAttributes.FilterItem = DrataVia.DataMapper.Filter.CreateFilter(DrataVia.DataMapper.Expressions.CreateFilter("Name", DrataVia.DataMapper.DMPAttributes.Interfaces.IListFilter.CompareType.InList, String.Format("%{0}%", words), True))
            Dim roles As IEnumerable(Of DrataVia.Objects.Interfaces.IRoleGroup) = RoleManager.RoleGroupManagement.ListRoleGroups(sortCriteria, filter, 0, 0, Nothing)
            If roles IsNot Nothing AndAlso roles.Any Then
                For i As Integer = 0 To roles.Count - 1
                    XVItens.Add(New ListItem(("<p>" & roles(i).Name), "p" & roles(i).Id.ToString))
                Next
            End If
        End If


        ' The same fallback as Initialize, since MaxResult may be unset on a postback.
        If Me.MaxResult < 1 Then Me.MaxResult = 20
        'Colocar na lista avaliando se não foi aceito anteriormente
        For i As Integer = 0 To XVItens.Count - 1
            ' The check runs before each add, so the list can reach MaxResult + 1 entries. For
            ' example, with MaxResult 20 the loop stops only once the count is 21.
            If Me.lstRefused.Items.Count > Me.MaxResult Then Exit For
            ' Entries already in lstAccepted are left out, so adding from a fresh search does not
            ' duplicate them.
            If Me.lstAccepted.Items.FindByValue(XVItens(i).Value) Is Nothing Then
                Me.lstRefused.Items.Add(XVItens(i))
            End If
        Next

    End Sub

#End Region

#Region "List Management"

    ''' <summary>
    ''' Whenever a non-placeholder context is chosen, it is added first, unless that value is
    ''' already accepted, and this happens even if no search item is moved. Search items themselves
    ''' are not rechecked for duplicates here; they were filtered against lstAccepted when the
    ''' search ran.
    ''' </summary>
    Private Sub AddItems(allItems As Boolean)
        'Todos dos recusados ou selecionados
        If String.IsNullOrWhiteSpace(Me.ddlContext.SelectedValue) = False Then
            If Me.lstAccepted.Items.FindByValue(Me.ddlContext.SelectedValue) Is Nothing Then
                Me.lstAccepted.Items.Add(New ListItem(ddlContext.SelectedItem.Text, ddlContext.SelectedValue))
            End If
        End If
        If allItems Then 'Todos
            For i As Integer = 0 To Me.lstRefused.Items.Count - 1
                Me.lstAccepted.Items.Add(Me.lstRefused.Items(i))
            Next
            Me.lstRefused.Items.Clear()
        Else
            Dim remover As List(Of Integer) = New List(Of Integer)
            For i As Integer = 0 To Me.lstRefused.Items.Count - 1
                If Me.lstRefused.Items(i).Selected Then
                    Me.lstAccepted.Items.Add(Me.lstRefused.Items(i))

                    ' Indices are only recorded during the forward pass, because removing inside
                    ' the loop would shift the items still to be visited.
                    remover.Add(i)
                End If
            Next
            If remover.Any Then
                ' Removal runs from the highest index down so earlier indices stay valid. For
                ' example, with indices 1 and 3 recorded, index 3 is removed before index 1.
                For i As Integer = remover.Count - 1 To 0 Step -1
                    Me.lstRefused.Items.RemoveAt(remover(i))
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removed entries are dropped rather than returned to lstRefused. They reappear only when a
    ''' new search returns them.
    ''' </summary>
    Private Sub RemoveItems(allItems As Boolean)
        If allItems Then 'Todos
            Me.lstAccepted.Items.Clear()
        Else
            Dim Remove As List(Of Integer) = New List(Of Integer)
            For i As Integer = 0 To Me.lstAccepted.Items.Count - 1
                If Me.lstAccepted.Items(i).Selected Then
                    Remove.Add(i)
                End If
            Next
            If Remove.Any Then
                ' Selected indices are removed highest first for the same reason as in AddItems.
                For i As Integer = Remove.Count - 1 To 0 Step -1
                    Me.lstAccepted.Items.RemoveAt(Remove(i))
                Next
            End If
        End If

    End Sub

#End Region

#End Region

End Class
End Namespace
