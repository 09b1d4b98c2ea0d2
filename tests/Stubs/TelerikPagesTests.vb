Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Objects.Interfaces
Imports Telerik.Web.UI
Imports Xunit

Namespace Stubs

    ''' <summary>
    ''' Pages of the program that bind Telerik's grid, combo box and tab strip (their stand-ins here),
    ''' driven behind the licence check with their markup-nested pieces put in place as the markup
    ''' declares them, then rendered.
    ''' </summary>
    Public Class TelerikPagesTests
        Inherits UsersTest

        Private Shared Function Render(ctl As Control) As String
            Dim sw As New StringWriter()
            ctl.RenderControl(New HtmlTextWriter(sw))
            Return sw.ToString()
        End Function

        Private Shared Function DataRows(html As String) As String()
            Return Regex.Matches(html, "<tr class=""rg(Alt)?Row[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match)().Select(Function(m) m.Groups(2).Value).ToArray()
        End Function

        ''' <summary>
        ''' Users.aspx: the role picker (a RadComboBox) filters the user grid (a RadGrid bound through
        ''' the page's ObjectDataSource) on a refresh post-back.
        ''' </summary>
        <Fact>
        Public Sub UsersPageListsTheUsersOfTheRolePicked()
            Dim role As IRole = NewRole(NewLogin("PgRole"))
            Dim inRole = {NewLogin("pgb"), NewLogin("pga")}
            Dim outside As String = NewLogin("pgc")
            For Each login In inRole.Concat({outside})
                CreateUser(login, "Secret#123")
            Next
            NewRequest()
            Roles.AddUserToRole(inRole(0), role.Name)
            Roles.AddUserToRole(inRole(1), role.Name)

            NewRequest("admin")
            Dim page = PageDriver.Build(Of DrataVia.ValdaRex.UI.Users)()
            Dim grid = PageDriver.Ctl(Of RadGrid)(page, "grdUser")
            ' the grid's columns and its data source, as the page's markup declares them
            grid.AutoGenerateColumns = False
            For Each field In {"Id", "Guid", "FullName", "Email", "Login", "WinLogon"}
                grid.Columns.Add(New GridBoundColumn With {.DataField = field})
            Next
            Dim ods = PageDriver.Ctl(Of ObjectDataSource)(page, "UserODS")
            ods.TypeName = GetType(DrataVia.ValdaRex.Management.ObjectDataSources.User).AssemblyQualifiedName
            ods.SelectMethod = "GetItems"
            ods.SortParameterName = "Column"
            ods.SelectCountMethod = "CountItems"
            ods.EnablePaging = True
            ods.MaximumRowsParameterName = "MaximumRows"
            ods.StartRowIndexParameterName = "StartRowIndex"
            ods.SelectParameters.Add(New ControlParameter("PortalId", TypeCode.Int32, "portalpicker", "CurrentPortal"))
            ods.SelectParameters.Add(New ControlParameter("Username", TypeCode.String, "txtusername", "Text"))
            ods.SelectParameters.Add(New ControlParameter("UserRole", TypeCode.Int32, "rolepicker", "SelectedValue"))
            ods.SelectParameters.Add(New ControlParameter("UserRoleGroup", TypeCode.Int32, "rolegrouppicker", "SelectedValue"))
            ods.SelectParameters.Add(New ControlParameter("UserStatus", TypeCode.String, "ddlStatus", "SelectedValue"))

            PageDriver.Raise(page, "TrataRegionalization")
            ' the role picked in the combo: the picker's own code puts that role in as its item
            Dim picker = PageDriver.Ctl(Of DrataVia.ServerControls.RolePicker)(page, "rolepicker")
            picker.SelectedValue = role.Id.ToString()
            Assert.Equal(role.Id.ToString(), picker.SelectedValue)
            Assert.Contains(">" & role.Name & "</option>", Render(picker))

            ' the refresh post-back: the hidden field holds a time stamp
            PageDriver.Ctl(Of HiddenField)(page, "PostBackHidden").Value = "1700000000000"
            GetType(DrataVia.ValdaRex.UI.Users).GetMethod("LoadUsers", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(page, New Object() {True})

            Dim rows = DataRows(Render(grid))
            Assert.Equal(2, rows.Length)
            Assert.All(inRole, Sub(login) Assert.Single(rows, Function(r) r.Contains("<td>" & login & "</td>")))
            Assert.DoesNotContain(rows, Function(r) r.Contains(outside))
            ' a row's click keeps the page's own script (ItemCreated) that the edit and delete links read
            Assert.Matches("<tr class=""rgRow"" onclick=""javascript:MySelectedItem = &#39;[^&]+&#39;;RadGridSelect\(", Render(grid))
        End Sub

        ''' <summary>
        ''' GalleryEdit.aspx opening a gallery: its tab strip and multipage switch to the items tab,
        ''' whose grid (template and bound columns) lists the gallery's items.
        ''' </summary>
        <Fact>
        Public Sub GalleryEditShowsTheItemsTabWithTheGalleryItems()
            NewRequest("admin")
            Dim key As String = Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim portal As New DrataVia.ValdaRex.ValueObjects.Portal With {.Name = "Gallery " & key, .Alias = "g" & key, .Folder = "g" & key & "/"}
            DrataVia.DataMapper.DBContext.AddItem(portal)
            Dim area As New DrataVia.ValdaRex.ValueObjects.Area With {.Name = "Photos " & key, .Alias = "photos", .Folder = "photos/", .Portal = portal}
            DrataVia.DataMapper.DBContext.AddItem(area)
            Dim gallery As New DrataVia.ValdaRex.BaseModules.ValueObjects.Gallery With {.AreaId = area.Id, .Description = "Trip", .Path = "trip"}
            DrataVia.ValdaRex.BaseModules.Management.Gallery.Create(gallery)
            For Each item In {("Beach", "beach.jpg", 1), ("Hills", "hills.png", 2)}
                DrataVia.ValdaRex.BaseModules.Management.GalleryItem.Create(New DrataVia.ValdaRex.BaseModules.ValueObjects.GalleryItem With {.Gallery = gallery, .Title = item.Item1, .FileName = item.Item2, .Order = item.Item3})
            Next

            Dim page = PageDriver.Build(Of DrataVia.ValdaRex.BaseModules.UI.GalleryEdit)()
            ' the tabs, the page views and the grid's columns, nested as the page's markup nests them
            Dim tabs = PageDriver.Ctl(Of RadTabStrip)(page, "PainelTabs")
            For Each tabName In {"Galeria", "Imagem"}
                Dim tab = PageDriver.Ctl(Of RadTab)(page, tabName)
                page.Controls.Remove(tab)
                tabs.Tabs.Add(tab)
            Next
            Dim form As New System.Web.UI.HtmlControls.HtmlForm With {.ID = "form1"}
            For Each child In page.Controls.Cast(Of Control)().ToArray()
                form.Controls.Add(child)
            Next
            page.Controls.Add(form)
            Dim views = PageDriver.Ctl(Of RadMultiPage)(page, "Tabs")
            views.Controls.Add(PageDriver.Ctl(Of RadPageView)(page, "TabGaleria"))
            views.Controls.Add(PageDriver.Ctl(Of RadPageView)(page, "TabImagem"))
            Dim grid = PageDriver.Ctl(Of RadGrid)(page, "gridImagem")
            PageDriver.Ctl(Of RadPageView)(page, "TabImagem").Controls.Add(grid)
            grid.AutoGenerateColumns = False
            grid.Columns.Add(New GridTemplateColumn With {.ItemTemplate = New CompiledTemplateBuilder(Sub(c) c.Controls.Add(New HyperLink With {.ID = "hypImagem"}))})
            grid.Columns.Add(New GridTemplateColumn With {.ItemTemplate = New CompiledTemplateBuilder(Sub(c) c.Controls.Add(New ImageButton With {.ID = "btnedit"}))})
            grid.Columns.Add(New GridTemplateColumn With {.ItemTemplate = New CompiledTemplateBuilder(Sub(c) c.Controls.Add(New ImageButton With {.ID = "btndelete"}))})
            grid.Columns.Add(New GridBoundColumn With {.DataField = "Order"})
            grid.Columns.Add(New GridBoundColumn With {.DataField = "Title"})

            ' the first load of GalleryEdit.aspx?ID=..., past its licence check
            PageDriver.Raise(page, "TrataRegionalization")
            GetType(DrataVia.ValdaRex.BaseModules.UI.GalleryEdit).GetMethod("RecuperaGaleria", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(page, New Object() {gallery.Id})

            Dim strip = Render(tabs)
            Assert.Equal(2, Regex.Matches(strip, "<li class=""rtsLI").Count)
            Assert.Matches("<li class=""rtsLI rtsSelected""><a class=""rtsLink"" href=""[^""]*"">[^<]*</a></li></ul>", strip)
            ' rendered here outside the page's own render step, where Mono's event validation would refuse the grid's buttons
            page.EnableEventValidation = False
            Dim html = Render(page)
            Assert.Contains("id=""TabImagem""", html)
            Assert.DoesNotContain("id=""TabGaleria""", html)

            Dim rows = DataRows(html)
            Assert.Equal(2, rows.Length)
            Assert.Matches("href=""[^""]*/g" & key & "/photos/trip/beach\.jpg"" target=""_previewimg"">Beach</a>", rows(0))
            Assert.Contains("<td>1</td><td>Beach</td>", rows(0))
            Assert.Contains("<td>2</td><td>Hills</td>", rows(1))
        End Sub

    End Class

End Namespace
