' Lets a signed-in user choose which of their roles or role groups is active as the "dynamic
' role". On the first request, LoadCombo asks the user lookup for role and group names, as the
' module settings allow, and fills lstroles. It puts an "all" entry first and preselects the
' stored dynamic role. The control hides itself for anonymous users, and also when there is
' nothing to choose between. Picking an entry stores it through Security.SetDynamicRoles and
' redirects to the request's return URL, so the page is requested again.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.Objects.Interfaces
Imports DrataVia.Library.Utils
Imports DrataVia.Globalization
Imports DrataVia.AccessManagement

Partial Public Class DynamicRoles
    Inherits BaseModulesFactory


    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "47689448-FCF2-46D9-91EC-26BD6F9D29DA"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "dynamicroles"
        End Get
    End Property

    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property MetadataCollection As System.Collections.Generic.List(Of ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim ls As New System.Collections.Generic.List(Of ValdaRex.ValueObjects.Modules.Metadata)
            ' Both settings default to True, so roles and role groups are both listed unless one
            ' is switched off.
            AddMetaData(ls, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "showroles", True)
            AddMetaData(ls, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "showrolegroups", True)
            Return ls
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing user or Id 0 is treated as anonymous, with no roles to switch, so nothing is
        ' loaded.
        If Settings.CurrentUser Is Nothing OrElse Settings.CurrentUser.Id = 0 Then
            HideMe()
            Return
        End If

        ' The list is filled only on the first request; postbacks rely on the list control keeping
        ' its items so the selection handler can read them.
        If Not Page.IsPostBack Then
            LoadCombo()
            ' After LoadCombo, a real choice always means at least three items, because "all" is
            ' added. Fewer than two means zero or one role, e.g. a single role gives Count 1 and
            ' the module hides.
            If lstroles.Items.Count < 2 Then
                HideMe()
            Else
                TrataRegionalization()
            End If
        End If
    End Sub

    Private Sub TrataRegionalization()
        lblselrole.Text = BaseModules.Management.MngGlossary.GetText("selrole")
    End Sub

    Private Sub LoadCombo()
        Dim showRoles As Boolean = GetMetaValue("showroles")
        Dim showGroups As Boolean = GetMetaValue("showrolegroups")
        ' With both settings off, the list stays empty and Page_Load hides the module.
        If showRoles OrElse showGroups Then
            Dim fields As New System.Collections.Generic.List(Of String)
            If showRoles Then
                fields.Add("Roles(0).Name")
            End If
            If showGroups Then
                fields.Add("RoleGroups(0).Name")
            End If
            ' The field list names the related collections the lookup is asked to fill. Only the
            ' ones whose setting is on are requested.
            Dim user As IUserBase = AccessManagement.AdvancedManagement.UserBaseManager.GetUser(CStr(Settings.CurrentUser.Id), fields, False)
            If Not user Is Nothing Then
                If showRoles Then
                    For Each role As IRole In user.Roles
                        lstroles.Items.Add(New System.Web.UI.WebControls.ListItem(role.Name, role.Id))
                    Next
                End If
                If showGroups Then
                    For Each grp As IRoleGroup In user.RoleGroups
                        ' Group values get a "p" prefix, so group 5 becomes "p5" and cannot clash
                        ' with role 5. The text is prefixed "<p> " to set groups apart.
                        lstroles.Items.Add(New System.Web.UI.WebControls.ListItem(String.Format("<p> {0}", grp.Name), String.Format("p{0}", grp.Id)))
                    Next
                End If
                If lstroles.Items.Count >= 2 Then
                    ' The "all" entry takes index 0 with value 0. The change handler treats index
                    ' 0 as clearing the dynamic role.
                    lstroles.Items.Insert(0, New System.Web.UI.WebControls.ListItem(BaseModules.Management.MngGlossary.GetText("msgall"), 0))
                    Dim role As String = AccessManagement.Security.GetCurrentDynamicRole()
                    ' The stored role is preselected only when it matches an existing value, e.g.
                    ' "p5". Otherwise the list keeps its default selection.
                    If Not String.IsNullOrWhiteSpace(role) AndAlso lstroles.Items.FindByValue(role) IsNot Nothing Then
                        lstroles.ClearSelection()
                        lstroles.Items.FindByValue(role).Selected = True
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub lstroles_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles lstroles.SelectedIndexChanged
        ' Index 0 ("all") and -1 (nothing selected) both clear the dynamic role with an empty
        ' string.
        If lstroles.SelectedIndex < 1 Then
            AccessManagement.Security.SetDynamicRoles(String.Empty)
        Else
            AccessManagement.Security.SetDynamicRoles(lstroles.SelectedValue)
        End If
        Response.Redirect(Settings.Request.ReturnURL)
    End Sub

End Class
