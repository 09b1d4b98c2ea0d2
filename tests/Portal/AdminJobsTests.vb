Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.Objects.Interfaces
Imports Xunit
Imports Management = DrataVia.ValdaRex.Management
Imports UI = DrataVia.ValdaRex.UI

Namespace Portal

    ''' <summary>
    ''' The portal's administration jobs (053), each driven through its page the way a post-back does:
    ''' the fields the user fills, then the page's own handler. The site stops these pages at the licence
    ''' check, and a role check passes only with a licence, so each test starts behind those checks.
    ''' </summary>
    Public Class AdminJobsTests
        Inherits UsersTest

        ''' <summary>The access list that the provider loads from /WFControls/BaseAccessList.ascx in the site.</summary>
        Private Shared Function WithList(Of T As Control)(access As T) As T
            Dim list = PageDriver.Build(Of DrataVia.AccessControls.BaseAccessList)()
            PageDriver.Ctl(Of Repeater)(list, "rptAccessList").ItemTemplate = New CompiledTemplateBuilder(
                Sub(item)
                    item.Controls.Add(New Label With {.ID = "itemName"})
                    item.Controls.Add(New HiddenField With {.ID = "aclId"})
                    item.Controls.Add(New LinkButton With {.ID = "lnkDelete"})
                End Sub)
            Dim inner As Control = access
            If TypeOf access Is UI.WFAccessList Then inner = PageDriver.Ctl(Of DrataVia.ServerControls.AccessList)(access, "CommonAccess")
            If TypeOf access Is DrataVia.WebControls.AccessList Then inner = PageDriver.Ctl(Of DrataVia.ServerControls.AccessList)(access, "myAccessList")
            inner.Controls.Add(list)
            Return access
        End Function

        ''' <summary>Sets what the page keeps in its view state between post-backs (an id from the query).</summary>
        Private Shared Sub SetState(page As Object, name As String, value As Object)
            page.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(page, value)
        End Sub

        Private Shared Function Closed(page As Page, Optional key As String = "Close") As Boolean
            Return page.ClientScript.IsStartupScriptRegistered(page.GetType(), key)
        End Function

        ''' <summary>The start-up script the page registered under a key.</summary>
        Private Shared Function Script(page As Page, key As String) As String
            Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
            Dim entry As Object = GetType(ClientScriptManager).GetField("startupScriptBlocks", flags).GetValue(page.ClientScript)
            While entry IsNot Nothing
                If CStr(entry.GetType().GetField("Key", flags).GetValue(entry)) = key Then Return CStr(entry.GetType().GetField("Script", flags).GetValue(entry))
                entry = entry.GetType().GetField("Next", flags).GetValue(entry)
            End While
            Return Nothing
        End Function

        Private Shared Sub NewAdminRequest(Optional query As String = "", Optional userName As String = "admin")
            ' a worker request as the host gives one, so the request knows the application's path
            HttpContext.Current = New HttpContext(New SiteWorkerRequest("WFAdmin/page.aspx", query))
            HttpContext.Current.User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(userName), New String() {})
        End Sub

        <Fact>
        Public Sub RoleEditAndRoleGroupEditAddARoleWithAUserAndAGroupWithTheRoles()
            Dim login As String = NewLogin("rle")
            Dim user As MembershipUser = CreateUser(login, "Secret#123")
            Dim other As IRole = NewRole(NewLogin("Other"))

            NewAdminRequest()
            Dim roleName As String = NewLogin("PageRole")
            Dim rolePage = PageDriver.Build(Of UI.RoleEdit)()
            PageDriver.Ctl(Of TextBox)(rolePage, "txtname").Text = roleName
            PageDriver.Ctl(Of CheckBox)(rolePage, "chkEnabled").Checked = True
            WithList(PageDriver.Ctl(Of DrataVia.ServerControls.AccessList)(rolePage, "users")).SelectedValues = "u" & CInt(user.ProviderUserKey) & ";"
            PageDriver.Raise(rolePage, "btnok_Click")
            Assert.True(Closed(rolePage))

            NewRequest()
            Assert.True(Roles.IsUserInRole(login, roleName))
            Dim role As IRole = RoleManagement.GetRolebyName(roleName)

            NewAdminRequest()
            Dim groupName As String = NewLogin("PageGroup")
            Dim groupPage = PageDriver.Build(Of UI.RoleGroupEdit)()
            PageDriver.Ctl(Of TextBox)(groupPage, "txtname").Text = groupName
            PageDriver.Ctl(Of CheckBox)(groupPage, "chkEnabled").Checked = True
            WithList(PageDriver.Ctl(Of DrataVia.ServerControls.AccessList)(groupPage, "users"))
            Dim roleList = WithList(PageDriver.Ctl(Of DrataVia.ServerControls.AccessList)(groupPage, "roles"))
            ' a group needs at least two roles
            roleList.SelectedValues = role.Id & ";"
            PageDriver.Raise(groupPage, "btnok_Click")
            Assert.True(Closed(groupPage, "Error"))
            roleList.SelectedValues = role.Id & ";" & other.Id & ";"
            PageDriver.Raise(groupPage, "btnok_Click")
            Assert.True(Closed(groupPage))

            NewRequest()
            Dim group As IRoleGroup = RoleGroupManagement.FindRoleGroup("Name", groupName)
            Assert.Equal({role.Id, other.Id}.OrderBy(Function(i) i), RoleGroupManagement.ListRolesinGroup(group.Id).Select(Function(r) r.Id).OrderBy(Function(i) i))
        End Sub

        ''' <summary>The file as the upload control holds it after the post.</summary>
        Private Shared Sub Upload(upload As Telerik.Web.UI.RadAsyncUpload, fileName As String, content As Byte())
            Dim posted = GetType(HttpPostedFile).GetConstructors(BindingFlags.Instance Or BindingFlags.NonPublic)(0).Invoke(New Object() {fileName, "application/octet-stream", New MemoryStream(content), 0L, CLng(content.Length)})
            upload.UploadedFiles.Add(CType(GetType(Telerik.Web.UI.UploadedFile).GetConstructors(BindingFlags.Instance Or BindingFlags.NonPublic)(0).Invoke(New Object() {posted}), Telerik.Web.UI.UploadedFile))
        End Sub

        ''' <summary>Runs downloadfile.aspx (the download handler) on a link; returns what it sent, or Nothing.</summary>
        Private Shared Function Download(link As String) As String
            Dim body As New StringWriter()
            HttpContext.Current = New HttpContext(New SiteWorkerRequest("downloadfile.aspx", link.Substring(link.IndexOf("?"c) + 1), body))
            Try
                Call New DrataVia.ValdaRex.PortalCore.Handlers.DownloadHandler().ProcessRequest(HttpContext.Current)
            Catch ex As Threading.ThreadAbortException
                Threading.Thread.ResetAbort()
            End Try
            If HttpContext.Current.Response.RedirectLocation IsNot Nothing Then Return Nothing
            HttpContext.Current.Response.Flush()
            Return body.ToString()
        End Function

        <Fact>
        Public Sub AreaEditAndPageConfigMakeAPageThatPageExportAndPageImportCarry()
            Dim adminLogin As String = NewLogin("adm")
            CreateUser(adminLogin, "Secret#123")
            ' the area's administrators: a group of every sub-portal (owner -1)
            Dim admins As IRole = RoleManagement.GetObject()
            admins.Name = NewLogin("AreaAdmins")
            admins.Enabled = True
            admins.Owner = -1
            admins.Id = RoleManagement.AddRole(admins)

            NewAdminRequest()
            Dim areaName As String = NewLogin("Area")
            Dim areaPage = PageDriver.Build(Of UI.AreaEdit)()
            SetState(areaPage, "PortalID", -1)
            PageDriver.Raise(areaPage, "LoadCombo")
            PageDriver.Ctl(Of DropDownList)(areaPage, "lstpagetemplates").Items.Add(New ListItem("-Default-", ""))
            PageDriver.Ctl(Of DropDownList)(areaPage, "grpadmin").Items.FindByValue(admins.Id.ToString()).Selected = True
            PageDriver.Ctl(Of TextBox)(areaPage, "txtname").Text = areaName
            PageDriver.Ctl(Of TextBox)(areaPage, "txtfolder").Text = areaName.ToLower() & "/"
            WithList(PageDriver.Ctl(Of UI.WFAccessList)(areaPage, "listaacesso")).SelectedValues = ""
            PageDriver.Raise(areaPage, "btnok_Click")
            Assert.True(Closed(areaPage), Script(areaPage, "Error"))
            Dim area As DrataVia.ValdaRex.ValueObjects.Area = Management.Area.List(Nothing, Nothing, -1).Cast(Of DrataVia.ValdaRex.ValueObjects.Area)().Single(Function(a) a.Name = areaName)

            NewAdminRequest(userName:=adminLogin)
            Dim pageAlias As String = NewLogin("pg")
            Dim configPage = PageDriver.Build(Of UI.PageConfig)()
            SetState(configPage, "AreaId", area.Id)
            PageDriver.Ctl(Of TextBox)(configPage, "txtalias").Text = pageAlias
            PageDriver.Ctl(Of TextBox)(configPage, "txttitle").Text = "Exported page"
            WithList(PageDriver.Ctl(Of DrataVia.ServerControls.AccessList)(configPage, "readers")).SelectedValues = ""
            WithList(PageDriver.Ctl(Of DrataVia.ServerControls.AccessList)(configPage, "editors")).SelectedValues = admins.Id & ";"
            PageDriver.Raise(configPage, "btnok_Click")
            Assert.True(Closed(configPage, "OpenPreview"), Script(configPage, "Error"))
            Dim created As DrataVia.ValdaRex.ValueObjects.PortalPage = Management.PortalPage.GetPagebyAlias(area.Id, pageAlias)
            Assert.Equal("Exported page", created.Title)

            ' PageExport writes the .page file and hands a download link that expires in 5 minutes
            NewAdminRequest(String.Format("AreaId={0}&ExportId={1}", HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(area.Id)), HttpUtility.UrlEncode(DrataVia.Library.Encryption.EncNumber(created.Id))), adminLogin)
            Dim exportPage = PageDriver.Build(Of UI.PageExport)()
            PageDriver.Raise(exportPage, "btnExport_Click")
            Dim link As String = Script(exportPage, "Download").Split("'"c)(1)
            Dim exported As String = Download(link)
            Assert.Contains(pageAlias, Text.Encoding.UTF8.GetString(Convert.FromBase64String(exported)))
            Dim stale As String = DrataVia.ValdaRex.PortalCore.Handlers.DownloadHandler.GetLink(Management.Area.GetDataPath(area.Id) & "Pages/" & pageAlias & ".page", Now.AddMinutes(-10), "")
            Assert.Null(Download(stale))

            ' PageImport reads the uploaded file back; its pageAlias is taken in the area, so it is imported as a new page
            NewAdminRequest(userName:=adminLogin)
            Dim importPage = PageDriver.Build(Of UI.PageImport)()
            PageDriver.Raise(importPage, "TrataRegionalization")
            Dim uploader = PageDriver.Ctl(Of Telerik.Web.UI.RadAsyncUpload)(importPage, "fuArquivo")
            Upload(uploader, pageAlias & ".page", Text.Encoding.ASCII.GetBytes(exported))
            uploader.UploadedFiles(0).SaveAs(Path.Combine(uploader.TargetFolder, pageAlias & ".page"))
            Dim picker = PageDriver.Ctl(Of UI.WFPagePicker)(importPage, "portalPicker")
            picker.ShowArea = True
            PageDriver.Ctl(Of DropDownList)(picker, "ddlArea").Items.Add(New ListItem(area.Name, area.Id.ToString()) With {.Selected = True})
            WithList(PageDriver.Ctl(Of UI.WFAccessList)(importPage, "Readers"))
            WithList(PageDriver.Ctl(Of DrataVia.WebControls.AccessList)(importPage, "Editors"))
            PageDriver.Raise(importPage, "btnOk_Click")
            Assert.True(PageDriver.Ctl(Of Panel)(importPage, "pnlUpdate").Visible)
            PageDriver.Ctl(Of DropDownList)(importPage, "lstPages").SelectedIndex = 0
            PageDriver.Raise(importPage, "btnOkUpdate_Click")
            Assert.Equal(pageAlias, PageDriver.Ctl(Of TextBox)(importPage, "txtAlias").Text)
            PageDriver.Raise(importPage, "btnImport_Click")
            Assert.True(Closed(importPage, "Error"))
            PageDriver.Ctl(Of TextBox)(importPage, "txtAlias").Text = pageAlias & "b"
            PageDriver.Raise(importPage, "btnImport_Click")
            Assert.True(Closed(importPage, "OpenPreview"))
            Dim imported As DrataVia.ValdaRex.ValueObjects.PortalPage = Management.PortalPage.GetPagebyAlias(area.Id, pageAlias & "b")
            Assert.Equal("Exported page", imported.Title)
            Assert.NotEqual(created.Id, imported.Id)
        End Sub

        <Fact>
        Public Sub MenuEditAddsAMenuAndAnItemAndTranslationEditItsName()
            Dim editors As IRole = NewRole(NewLogin("MenuEditors"))
            NewAdminRequest()
            Dim menuAlias As String = NewLogin("mnu")
            Dim page = PageDriver.Build(Of UI.MenuEdit)()
            ' the tabs and their pages as the markup nests them
            Dim tabs = PageDriver.Ctl(Of Telerik.Web.UI.RadTabStrip)(page, "menutab")
            tabs.Tabs.Add(New Telerik.Web.UI.RadTab())
            tabs.Tabs.Add(New Telerik.Web.UI.RadTab())
            For Each view In {"MnuConfig", "MnuItems"}
                PageDriver.Ctl(Of Telerik.Web.UI.RadMultiPage)(page, "menupages").PageViews.Add(PageDriver.Ctl(Of Telerik.Web.UI.RadPageView)(page, view))
            Next
            SetState(page, "PortalID", -1)
            PageDriver.Ctl(Of TextBox)(page, "txtalias").Text = menuAlias
            WithList(PageDriver.Ctl(Of DrataVia.ServerControls.AccessList)(page, "lsteditors")).SelectedValues = editors.Id & ";"
            WithList(PageDriver.Ctl(Of DrataVia.ServerControls.AccessList)(page, "lstreaders")).SelectedValues = ""
            WithList(PageDriver.Ctl(Of DrataVia.ServerControls.AccessList)(page, "Readers"))
            ' btnok_Click refuses a user outside the editor groups, and without a licence nobody is in one
            PageDriver.Raise(page, "btnok_Click")
            Assert.True(Closed(page, "Error"))
            PageDriver.Raise(page, "CreateMenu")
            Dim menu As DrataVia.Objects.Menu = DrataVia.Menu.Management.MenuConfig.GetInfobyAlias(menuAlias)
            Assert.Equal(editors.Id & ";", menu.Editors)
            Assert.Equal(1, tabs.SelectedIndex)

            PageDriver.Raise(page, "btnaddroot_Click", New ImageClickEventArgs(0, 0))
            PageDriver.Ctl(Of TextBox)(page, "txttitle").Text = "Contact"
            PageDriver.Ctl(Of TextBox)(page, "txtnamekey").Text = menuAlias & ".contact"
            PageDriver.Ctl(Of TextBox)(PageDriver.Ctl(Of UI.URLPicker)(page, "ItemURL"), "txturl").Text = "http://example.test/contact"
            PageDriver.Raise(page, "btnokitem_Click")
            Dim item As DrataVia.Objects.MenuItem = DrataVia.Menu.Management.MenuItem.GetInfo(CInt(page.GetType().GetProperty("CurrentItem", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(page)))
            Assert.Equal({"Contact", "001", "http://example.test/contact"}, {item.Name, item.Hierarchy, item.Url})
            Assert.Equal(menu.Id, item.ParentMenu.Id)

            NewAdminRequest()
            Dim translation = PageDriver.Build(Of UI.TranslationEdit)()
            PageDriver.Ctl(Of TextBox)(translation, "txtlanguage").Text = "pt-BR"
            PageDriver.Ctl(Of TextBox)(translation, "txtnamekey").Text = item.NameKey
            PageDriver.Ctl(Of TextBox)(translation, "txtmessage").Text = "Contato"
            PageDriver.Raise(translation, "btnok_Click")
            Assert.True(Closed(translation))
            Assert.Equal("Contato", DrataVia.Menu.Management.MenuTranslation.GetTranslation(item.NameKey, "pt-BR"))
        End Sub

        <Fact>
        Public Sub ConfigurationSavesASettingThatIsReadBack()
            NewAdminRequest()
            ' the containers that the page lists for the default one
            If Management.Container.List().Count = 0 Then Management.Container.Create(New DrataVia.ValdaRex.ValueObjects.Container With {.Title = "Plain", .Filename = "plain.ascx"})
            Dim before As String = Management.Settings.AppSettings.LoginText
            Dim page = PageDriver.Build(Of UI.Configuration)()
            PageDriver.Raise(page, "TrataRegionalization")
            PageDriver.Raise(page, "LoadCombos")
            PageDriver.Raise(page, "LoadSettings")
            ' the templates of WFContent/Templates that LoadPageTemplates lists in the site
            PageDriver.Ctl(Of DropDownList)(page, "lsttemplates").Items.Add(New ListItem("roottemplate.aspx") With {.Selected = True})
            Dim text As String = NewLogin("Welcome ")
            PageDriver.Ctl(Of TextBox)(page, "txtlogintext").Text = text
            Try
                PageDriver.Raise(page, "btnok_Click")
                Assert.True(Closed(page, "UpdOK"))

                NewAdminRequest()
                Dim again = PageDriver.Build(Of UI.Configuration)()
                PageDriver.Raise(again, "TrataRegionalization")
                PageDriver.Raise(again, "LoadSettings")
                Assert.Equal(text, PageDriver.Ctl(Of TextBox)(again, "txtlogintext").Text)
            Finally
                Dim settings = Management.Settings.AppSettings
                settings.LoginText = before
                Management.Settings.AppSettings = settings
            End Try
        End Sub

        <Fact>
        Public Sub WFTagsSuggestsSavedTagsFromThreeLetters()
            NewAdminRequest()
            Dim tag As String = NewLogin("tag")
            Management.Tags.Create(New DrataVia.ValdaRex.ValueObjects.Tags With {.Name = tag, .Identifier = "1", .Qualifier = "PAGE", .ViewURL = "", .Readers = ""})
            Dim service As New UI.WFTags1()
            Assert.Equal({tag}, service.GetTags(tag.Substring(0, 9), 10))
            Assert.Empty(service.GetTags("ta", 10))
        End Sub

    End Class

    ''' <summary>A request as the host hands it: the application at "/" in the test's folder, site paths mapped under it.</summary>
    Friend Class SiteWorkerRequest
        Inherits Hosting.SimpleWorkerRequest

        Public Sub New(page As String, query As String, Optional output As TextWriter = Nothing)
            MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, page, query, If(output, New StringWriter()))
            Me.output = If(output, TextWriter.Null)
        End Sub

        Private ReadOnly output As TextWriter

        Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
            output.Write(File.ReadAllText(filename).Substring(CInt(offset), CInt(length)))
        End Sub

        Public Overrides Function MapPath(virtualPath As String) As String
            Return Path.Combine(GetAppPathTranslated(), virtualPath.TrimStart("/"c))
        End Function
    End Class

End Namespace
