Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports DrataVia.AccessManagement
Imports DrataVia.Objects.Interfaces
Imports Xunit

Namespace Portal

    ''' <summary>
    ''' The administration pages of 053, driven as a post-back drives them: the fields the user fills, then
    ''' the page's own button handler.
    ''' </summary>
    Public Class AdminPagesTests
        Inherits UsersTest

        <Fact>
        Public Sub LocationEditThenUserEditAddsAUserInARole()
            Dim role As IRole = NewRole(NewLogin("AdmRole"))
            Dim login As String = NewLogin("adm")

            NewRequest("admin")
            Dim locationPage = PageDriver.Build(Of DrataVia.ValdaRex.UI.LocationEdit)()
            PageDriver.Ctl(Of TextBox)(locationPage, "txtname").Text = login
            PageDriver.Ctl(Of TextBox)(locationPage, "txttimezone").Text = "-3"
            PageDriver.Raise(locationPage, "btnok_Click")

            Dim page = PageDriver.Build(Of DrataVia.ValdaRex.UI.UserEdit)()
            ' the tabs as the markup nests them in the tab strip
            For Each tabName In {"tbcadastro", "tbmember", "tbprofile"}
                PageDriver.Ctl(Of Telerik.Web.UI.RadTabStrip)(page, "tabusers").Tabs.Add(PageDriver.Ctl(Of Telerik.Web.UI.RadTab)(page, tabName))
            Next
            PageDriver.Raise(page, "LoadLocations")
            PageDriver.Raise(page, "LoadProfileFields")
            PageDriver.Ctl(Of DropDownList)(page, "lstlocation").Items.FindByText(login).Selected = True
            PageDriver.Ctl(Of TextBox)(page, "txtname").Text = "Admin Page User"
            PageDriver.Ctl(Of TextBox)(page, "txtlogin").Text = login
            PageDriver.Ctl(Of TextBox)(page, "txtemail").Text = login & "@example.test"
            PageDriver.Ctl(Of TextBox)(page, "txtpwd").Text = "Secret#123"
            ' the access list that the provider loads from /WFControls/BaseAccessList.ascx in the site
            Dim access = PageDriver.Ctl(Of DrataVia.ValdaRex.UI.WFAccessList)(page, "useraccess")
            Dim list = PageDriver.Build(Of DrataVia.AccessControls.BaseAccessList)()
            PageDriver.Ctl(Of Repeater)(list, "rptAccessList").ItemTemplate = New System.Web.UI.CompiledTemplateBuilder(
                Sub(item)
                    item.Controls.Add(New Label With {.ID = "itemName"})
                    item.Controls.Add(New HiddenField With {.ID = "aclId"})
                    item.Controls.Add(New LinkButton With {.ID = "lnkDelete"})
                End Sub)
            PageDriver.Ctl(Of DrataVia.ServerControls.AccessList)(access, "CommonAccess").Controls.Add(list)
            access.SelectedValues = role.Id & ";"
            PageDriver.Raise(page, "btnok_Click")
            Assert.True(page.ClientScript.IsStartupScriptRegistered(page.GetType(), "Close"))

            NewRequest()
            Assert.True(Membership.ValidateUser(login, "Secret#123"))
            Assert.True(Roles.IsUserInRole(login, role.Name))
        End Sub

    End Class

End Namespace
