' Creates or edits a role (group) belonging to a portal. On the first request the page reads the
' encrypted portal and role ids from the query string, fills the form from the stored role, and
' sets which owner the user picker works under. The ids and a read-only flag live in ViewState so
' they survive postbacks. Setting RoleId loads the role into the controls at once, and setting
' PortalID shows the portal's name at once. On OK, a RoleId of zero creates a new role; otherwise
' the role is reloaded and updated unless it is read-only. The picker's selection is then compared
' with the current members to add and remove users, and a client script closes the dialog.
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Library

Partial Class RoleEdit
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns 0 when nothing was stored, which is also what the page keeps when the query string
    ''' has no portalid. The setter has a side effect: it looks up the portal and writes its name to
    ''' lblportal.
    ''' </summary>
    Private Property PortalID() As Integer
        Get
            If ViewState("PortalID") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("PortalID"))
            End If

        End Get
        Set(ByVal value As Integer)
            ViewState.Add("PortalID", value)
            ' Reads back through the getter, so the lookup uses the value stored on the previous
            ' line.
            Dim p As ValueObjects.Portal = Portal.GetInfo(PortalID)
            lblportal.Text = p.Name
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 means create mode in btnok_Click. Assigning it calls RestoreValues, which fills
    ''' the form and may disable it.
    ''' </summary>
    Private Property RoleId As Integer
        Get
            If ViewState("RoleId") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("RoleId"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("RoleId", value)
            RestoreValues()
        End Set
    End Property

    ''' <summary>
    ''' Set to True only by DesabilitaTela. btnok_Click checks it to skip changing the name and
    ''' enabled state of a role the user may not edit.
    ''' </summary>
    Private Property SystemRole As Boolean
        Get
            If ViewState("SystemRole") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState("SystemRole"))
            End If
        End Get
        Set(value As Boolean)
            ViewState.Add("SystemRole", value)
        End Set
    End Property

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Runs on every request, postbacks included, before anything else on the page.
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Registration/Roles.aspx")
        If Not IsPostBack Then
            If Not String.IsNullOrEmpty(Request.Item("portalid")) Then
                ' The query values are encrypted numbers, decrypted before use. Without portalid,
                ' PortalID stays 0, so a new role gets owner 0 and SetOwner leaves the picker's
                ' owner at -1.
                Me.PortalID = Encryption.DecNumber(Request.Item("portalid"))
            End If
            If Not String.IsNullOrEmpty(Request.Item("id")) Then
                ' Assigning here fills the form from the stored role through the RoleId setter.
                Me.RoleId = Encryption.DecNumber(Request.Item("id"))
            End If
            TrataRegionalization()
            SetOwner()
        End If

        Page.Title = String.Format(Globalization.Glossary.GetText("edition"), Globalization.Glossary.GetText("group").ToLower)
    End Sub

    ''' <summary>
    ''' encapsulamento de proprietário
    ''' </summary>
    ''' <remarks>
    ''' Define se as contas de portais com a propriedade adicional "encapsulateowner" com Value = "true" serão vistas somente por ela mesma ou suas subcontas ou também pelo owner.
    ''' Se encapsulateowner estiver ligado as contas da empresa não serão visíveis pelo owner, somente pelas próprias contas da empresa.
    ''' </remarks>
    Private Sub SetOwner()
        ' The owner stays -1 unless the encapsulation setting is on and a non-zero portal id was
        ' supplied. In that case the picker's owner becomes the portal id.
        Me.users.Owner = -1
        If (Library.Settings.GetSetting("WFFramework.Security.EncapsulateOwner", False) AndAlso Not Me.PortalID = 0) Then
            Me.users.Owner = Me.PortalID
        End If
    End Sub
    ''' <summary>
    ''' Restaura os dados da Role
    ''' </summary>
    Private Sub RestoreValues()

        Dim fields As New List(Of String)
        fields.Add("Users(0).Id")
        ' Only the users' Id field is requested, since building the selection string needs nothing
        ' else.
        Dim group As Objects.Interfaces.IRole = AccessManagement.RoleManager.RoleManagement.GetRole(Me.RoleId, fields)

        If group IsNot Nothing Then
            Me.txtname.Text = group.Name
            Me.chkEnabled.Checked = group.Enabled

            Dim sbUsers As New System.Text.StringBuilder
            ' Builds the picker's selection string in the form "u{id};". For example, users 7 and
            ' 12 give "u7;u12;". btnok_Click parses this back by splitting on ';' and removing the
            ' 'u'.
            For u As Int16 = 0 To (group.Users.Count - 1)
                sbUsers.AppendFormat("u{0};", group.Users(u).Id)
            Next
            Me.users.SelectedValues = sbUsers.ToString()

            If Not CanEdit(group) Then
                DesabilitaTela()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Non-system roles are always editable. A system role is editable only when its id is -1 or -5
    ''' and the current user is in role "-1". For example, role -5 with an admin user gives True,
    ''' and role -3 gives False for everyone.
    ''' </summary>
    Function CanEdit(roleInfo As Objects.Interfaces.IRole) As Boolean
        If Not roleInfo.SystemRole Then Return True
        If (roleInfo.Id = -1 OrElse roleInfo.Id = -5) AndAlso AccessManagement.Security.IsInRoles("-1") Then
            Return True 'Pode editar Grupos Administrador e Grupo Visitantes se é usuário Admin.
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Quando o grupo é do sistema e o usuário logado não pode editá-lo,
    ''' desabilita a tela
    ''' </summary>
    Private Sub DesabilitaTela()
        Me.txtname.Enabled = False
        Me.chkEnabled.Enabled = False
        ' The OK button is disabled too. The flag also makes the save path leave the role's name
        ' and enabled state untouched.
        Me.SystemRole = True
        Me.btnok.Enabled = False
        Me.users.Enabled = False
    End Sub
    ''' <summary>
    ''' Traz o glossário para os controles
    ''' </summary>
    Private Sub TrataRegionalization()
        Me.lblname.Text = Globalization.Glossary.GetText("name")
        Me.chkEnabled.Text = Globalization.Glossary.GetText("enabledm")
        Me.lblportaltitle.Text = Globalization.Glossary.GetText("subportal")
        Me.btnok.Text = Globalization.Glossary.GetText("ok")
        Me.btncancel.Value = Globalization.Glossary.GetText("cancel")
        ' Cancel is handled on the client by CancelEdit and does not post back.
        Me.btncancel.Attributes.Add("onclick", "CancelEdit();")
        Me.reqname.ErrorMessage = Globalization.Glossary.GetText("required")
        Me.lblusers.Text = Globalization.Glossary.GetText("users")
    End Sub


    ''' <summary>
    ''' salva todas as alterações feitas no formulário
    ''' </summary>
    Protected Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click

        ' Names shorter than three characters are rejected before any role is read or written.
        If txtname.Text.Length < 3 Then
            Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", "alert('" & String.Format(Management.MngGlossary.GetText("min3chars"), Globalization.Glossary.GetText("group").ToLower) & "');", True)
            Exit Sub
        End If

        Dim role As Objects.Interfaces.IRole = Nothing
        Dim newUsersToRole As New List(Of Integer)
        Dim originalUsersId As New List(Of Integer)

        If RoleId = 0 Then
            role = DrataVia.AccessManagement.RoleManager.RoleManagement.GetObject()
            role.Enabled = Me.chkEnabled.Checked
            role.Name = txtname.Text
            role.Owner = PortalID
            role.SystemRole = False
            role.WinRole = False
            Try
                ' AddRole returns the new id, and 0 is treated as failure. A duplicate name is
                ' recognised by the exception message prefix and gets a specific message without
                ' being logged. Any other exception is raised as a fault event.
                role.Id = AccessManagement.RoleManager.RoleManagement.AddRole(role)
                If role.Id = 0 Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", String.Format("alert('{0}');", String.Format(Globalization.Glossary.GetText("errupdatem"), Globalization.Glossary.GetText("group").ToLower)), True)
                    Exit Sub
                End If
            Catch ex As Exception
                Dim ReturnMessage As String = "Ocorreu uma falha ao salvar. Verifique os logs do portal para maiores detalhes."

                If ex.Message.StartsWith("Role name must be unique") Then
                    ReturnMessage = String.Format("Nome do grupo deve ser único para cada SubPortal. {0} já está em uso.", txtname.Text)
                Else
                    Monitoring.Events.Raise(Monitoring.EventTypes.Fault, "RoleEdit.SaveRole", ex.ToString, Monitoring.EventCodes.RoleEdit)
                End If

                ' The message is JavaScript-encoded because it can contain the name the user
                ' typed.
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", String.Format("alert('{0}');", System.Web.HttpUtility.JavaScriptStringEncode(ReturnMessage)), True)
                Exit Sub
            End Try
        Else
            Dim fields As New List(Of String)
            fields.Add("Users(0).Id")
            ' The role is reloaded with its member ids so the current membership can be compared
            ' with the selection.
            role = AccessManagement.RoleManager.RoleManagement.GetRole(RoleId, fields)

            If role Is Nothing OrElse role.Id = 0 Then
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", String.Format("alert('{0}');", String.Format(Globalization.Glossary.GetText("errupdatem"), Globalization.Glossary.GetText("group").ToLower)), True)
                Exit Sub
            End If

            ' Starts as every current member. Ids found in the selection are removed from it, so
            ' whatever is left afterwards is removed from the role.
            originalUsersId = (From u In role.Users Select u.Id).ToList

            If Not SystemRole Then
                role.Enabled = chkEnabled.Checked
                role.Name = txtname.Text
                If Not AccessManagement.RoleManager.RoleManagement.UpdateRole(role) Then
                    Page.ClientScript.RegisterStartupScript(Page.GetType, "Error", String.Format("alert('{0}');", String.Format(Globalization.Glossary.GetText("errupdatem"), Globalization.Glossary.GetText("group").ToLower)), True)
                    Exit Sub
                End If
            End If
        End If

        ' Example: the members are {3,5} and the selection is "u5;u9;". The 5 is dropped from the
        ' original list and 9 goes to the new list, so 9 is appended and 3 is removed. An empty
        ' selection removes every member. For a new role the original list is empty, so every
        ' selected user is appended.
        If Not String.IsNullOrWhiteSpace(users.SelectedValues) Then
            Dim selecteds As String() = users.SelectedValues.Split(";"c)
            For s As Integer = 0 To (selecteds.Count - 1)
                If Not String.IsNullOrWhiteSpace(selecteds(s)) Then
                    ' Strips every 'u' and converts the rest. A token that is not a number makes
                    ' CInt throw.
                    Dim Id As Integer = CInt(selecteds(s).Replace("u", String.Empty))
                    If originalUsersId.Contains(Id) Then
                        originalUsersId.Remove(Id)
                    Else
                        newUsersToRole.Add(Id)
                    End If
                End If
            Next
        End If

        If newUsersToRole.Count > 0 Then
            AccessManagement.RoleManager.RoleManagement.AppendUsersToRole(role.Id, newUsersToRole)
        End If
        If originalUsersId.Count > 0 Then
            AccessManagement.RoleManager.RoleManagement.RemoveUsersFromRole(role.Id, originalUsersId)
        End If

        ' Reached only when the save succeeded; every failure path exits earlier.
        Page.ClientScript.RegisterStartupScript(Page.GetType, "Close", "CloseAndRebind();", True)

    End Sub
End Class
