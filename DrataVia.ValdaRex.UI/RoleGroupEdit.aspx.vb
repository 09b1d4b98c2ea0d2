' Provides the code-behind for a page that creates or edits a role group, setting its name,
' enabled flag, member users and member roles. On first load, encrypted query values set the
' portal and group ids in view state, and setting the group id loads the group and pre-selects its
' members in the users and roles selectors. On OK, the group is added or updated, then the
' selected ids are compared with the stored ones so that only additions and removals are sent.
' Client script is registered to show errors or to close the dialog and rebind.
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.AccessManagement
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.Objects.Interfaces
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects

Partial Class RoleGroupEdit
    Inherits System.Web.UI.Page

#Region "Properties"

    ''' <summary>
    ''' Kept in view state so the value survives postbacks, and returns 0 when none was set; 0 is
    ''' treated as "no portal" by SetOwner.
    ''' </summary>
    Private Property PortalID() As Integer
        Get
            If ViewState("PortalID") Is Nothing Then
                Return 0
            Else
                Return CType( _
                    ViewState("PortalID"), Integer)
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("PortalID", Value)

            ' Reads PortalID back through the getter, which now returns the value just stored, to
            ' show the portal's name in the label.
            Dim obj As DrataVia.ValdaRex.ValueObjects.Portal = _
                    DrataVia.ValdaRex.Management.Portal.GetInfo( _
                                    PortalID)

            lblportal.Text = obj.Name
        End Set
    End Property

    ''' <summary>
    ''' Also kept in view state, where 0 means a new group; btnok_Click uses this to choose between
    ''' add and update.
    ''' </summary>
    Private Property RoleGroupId() As Integer
        Get
            If ViewState("RoleGroupId") Is Nothing Then
                Return 0
            Else
                Return CType( _
                    ViewState("RoleGroupId"), Integer)
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState.Add("RoleGroupId", Value)
            ' Setting the id loads the group straight away, so the form fields reflect it as soon
            ' as the query string is read.
            RestoreValues()
        End Set
    End Property

#End Region

#Region "Load"

    Protected Sub Page_Load(ByVal sender As Object, _
                            ByVal e As System.EventArgs) _
                            Handles MyBase.Load

        ' Access is checked against the role groups admin page on every request, postbacks
        ' included.
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/RoleGroups.aspx")
        If Not IsPostBack Then
            If (Not String.IsNullOrEmpty(Request.Item("portalid"))) Then
                ' PortalID is set before the group id and before SetOwner, because SetOwner reads
                ' it.
                PortalID = Encryption.DecNumber(Request.Item("portalid"))
            End If

            If (Not String.IsNullOrEmpty(Request.Item("id"))) Then
                RoleGroupId = Encryption.DecNumber(Request.Item("id"))
            End If

            SetOwner()

            TrataRegionalization()
        End If

        Page.Title = String.Format(Glossary.GetText("edition"), Glossary.GetText("profile").ToLower())
    End Sub

    Private Sub SetOwner()
        ' -1 is kept for users unless owner encapsulation is on and a portal was given. The roles
        ' owner is only set in that case.
        Me.users.Owner = -1

        If Library.Settings.GetSetting(Of Boolean)("WFFramework.Security.EncapsulateOwner", False) Then
            If PortalID = 0 Then Return
            Me.roles.Owner = PortalID
            Me.users.Owner = PortalID
        End If
    End Sub

#End Region

#Region "Load Role"

    Private Sub RestoreValues()
        ' Only the Id of each user and role is requested. That is enough to pre-select them and to
        ' compare them later.
        Dim retrieveMembers As New List(Of String) From {
            "Users(0).Id",
            "Roles(0).Id"
        }

        Dim obj As IRoleGroup = _
                RoleManager.RoleGroupManagement.GetRoleGroup( _
                        RoleGroupId, retrieveMembers)

        If obj IsNot Nothing Then
            txtname.Text = obj.Name
            chkEnabled.Checked = obj.Enabled

            Dim usersList As New StringBuilder()
            ' With an empty collection the loop bound is -1, so nothing is appended and the
            ' selector gets an empty string.
            For i As Int16 = 0 To CShort(obj.Users.Count - 1) Step 1
                ' User values carry a "u" prefix, for example users 5 and 7 give "u5;u7;". Role
                ' values have no prefix.
                usersList.AppendFormat("u{0};", obj.Users(i).Id)
            Next
            users.SelectedValues = usersList.ToString()

            Dim rolesList As New StringBuilder()
            For i As Int16 = 0 To CShort(obj.Roles.Count - 1) Step 1
                rolesList.AppendFormat("{0};", obj.Roles(i).Id)
            Next
            roles.SelectedValues = rolesList.ToString()
        End If
    End Sub

#End Region

#Region "Regionalization"

    Private Sub TrataRegionalization()
        lblname.Text = Glossary.GetText("name")
        chkEnabled.Text = Glossary.GetText("enabledm")
        lblportaltitle.Text = Glossary.GetText("subportal")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")

        ' The cancel button is given a client handler, so cancelling runs in the browser.
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        reqname.ErrorMessage = Glossary.GetText("required")
        lblusers.Text = Glossary.GetText("users")
        lblroles.Text = Glossary.GetText("groups")
    End Sub

#End Region

#Region "Update"

    Protected Sub btnok_Click(ByVal sender As Object, _
                              ByVal e As EventArgs) _
                              Handles btnok.Click

        ' Names shorter than three characters are rejected before anything is saved.
        If (txtname.Text.Length < 3) Then
            Page.ClientScript.RegisterStartupScript( _
                Page.GetType(), "Error", _
                "alert('" & _
                String.Format(MngGlossary.GetText("min3chars"), Glossary.GetText("profile").ToLower()) & "');", _
                True)

            Return
        End If

        ' Validation runs before any add or update, so a rejected form changes nothing.
        If Not CheckMinRoles(roles.SelectedValues) Then
            Page.ClientScript.RegisterStartupScript( _
                Page.GetType(), "Error", _
                String.Format("alert('{0}');", MngGlossary.GetText("errmingroup")), _
                True)
            Return
        End If

        Dim obj As IRoleGroup
        Dim new_users As New List(Of Integer)
        Dim curr_users As New List(Of Integer)

        Dim new_roles As New List(Of Integer)
        Dim curr_roles As New List(Of Integer)

        ' A zero id creates a new group owned by the current portal. The current-member lists stay
        ' empty, so every selected id is appended.
        If (RoleGroupId = 0) Then
            obj = RoleManager.RoleGroupManagement.GetObject()
            obj.Enabled = chkEnabled.Checked
            obj.Name = txtname.Text
            obj.Owner = PortalID

            obj.Id = RoleManager.RoleGroupManagement.AddRoleGroup(obj)

            ' The returned id is checked for 0 here, and on 0 the method stops before any member
            ' changes.
            If obj.Id = 0 Then
                Page.ClientScript.RegisterStartupScript( _
                    Page.GetType(), "Error", _
                    "alert('" & _
                    String.Format( _
                        Glossary.GetText("errupdatem"), Glossary.GetText("profile").ToLower()) & "');", _
                    True)

                Return
            End If

        Else
            ' The members to load go as an IList(Of String), not as an integer.
            Dim members As New List(Of String) From {
                "Users(0).Id",
                "Roles(0).Id"
            }

            obj = RoleManager.RoleGroupManagement.GetRoleGroup(RoleGroupId, members)

            If obj Is Nothing OrElse obj.Id = 0 Then
                Page.ClientScript.RegisterStartupScript( _
                    Page.GetType(), "Error", _
                    "alert('" & _
                    String.Format( _
                        Glossary.GetText("errupdatem"), Glossary.GetText("profile")) & "');", _
                    True)

                Return
            End If

            obj.Enabled = chkEnabled.Checked
            obj.Name = txtname.Text

            ' These snapshots of the stored members are the baseline for the diff below, and they
            ' are taken before the update is saved.
            curr_users = obj.Users.Select(Function(u) u.Id).ToList()
            curr_roles = obj.Roles.Select(Function(r) r.Id).ToList()

            If Not RoleManager.RoleGroupManagement.UpdateRoleGroup(obj) Then
                Page.ClientScript.RegisterStartupScript( _
                    Page.GetType(), "Error", _
                    "alert('" & _
                    String.Format( _
                        Glossary.GetText("errupdatem"), Glossary.GetText("profile")) & "');", _
                    True)

                Return
            End If
        End If

        ' rol
        If Not String.IsNullOrWhiteSpace(roles.SelectedValues) Then
            ' Selected ids already in the group are removed from curr_roles, and the rest go to
            ' new_roles. Whatever is left in curr_roles was deselected. For example, stored
            ' {1,2,3} and selected "2;4;" give append {4} and remove {1,3}.
            For Each Id As String In roles.SelectedValues.Split(";"c)
                If Not String.IsNullOrWhiteSpace(Id) Then
                    Dim rId As Integer = CInt(Id)

                    If curr_roles.Contains(rId) Then
                        curr_roles.Remove(rId)
                    Else
                        new_roles.Add(rId)
                    End If
                End If
            Next
        End If

        ' The append and remove calls are made only when their lists are non-empty.
        If new_roles.Count > 0 Then
            RoleManager.RoleGroupManagement.AppendRolesToRoleGroup(obj.Id, new_roles)
        End If

        If curr_roles.Count > 0 Then
            RoleManager.RoleGroupManagement.RemoveRolesFromRoleGroup(obj.Id, curr_roles)
        End If

        ' user
        If Not String.IsNullOrWhiteSpace(users.SelectedValues) Then
            For Each Id As String In users.SelectedValues.Split(";"c)
                If Not String.IsNullOrWhiteSpace(Id) Then
                    ' The "u" prefix added in RestoreValues is stripped before parsing, so "u5"
                    ' becomes 5. The same keep, add and remove diff as for roles then applies.
                    Dim userId As Integer = CInt(Id.Replace("u", String.Empty))

                    If curr_users.Contains(userId) Then
                        curr_users.Remove(userId)
                    Else
                        new_users.Add(userId)
                    End If
                End If
            Next
        End If

        If new_users.Count > 0 Then
            RoleManager.RoleGroupManagement.AppendUsersToRoleGroup(obj.Id, new_users)
        End If

        If curr_users.Count > 0 Then
            RoleManager.RoleGroupManagement.RemoveUsersFromRoleGroup( _
                    obj.Id, curr_users)
        End If

        ' The close script is registered only after all saves succeed, because every error path
        ' returns earlier.
        Page.ClientScript.RegisterStartupScript( _
                    Page.GetType(), "Close", _
                    "CloseAndRebind();", _
                    True)
    End Sub

    ''' <summary>
    ''' Returns False for an empty selection, and also when exactly one role is selected.
    ''' </summary>
    Private Function CheckMinRoles(ByVal rolesList As String) As Boolean
        If String.IsNullOrWhiteSpace(rolesList) Then Return False

        ' Blank entries are ignored, such as the one after a trailing ";". For example, "3;8;"
        ' counts 2 and passes, while "3;" counts 1 and fails.
        Return (From r In rolesList.Split(";"c) Where Not String.IsNullOrWhiteSpace(r) Select r).Count() > 1
    End Function

#End Region

End Class
