Imports DrataVia.Objects

Namespace Workflow

    ''' <summary>
    ''' The workflow's administration pages let in a user whom the portal's admin menu lists for the page
    ''' (PortalCore.Security.User.CheckAdminItemAccess): the menu's items for those pages, open to every signed-in user
    ''' (no readers), made through the menu's own management where the site lacks them.
    ''' </summary>
    Public Module WorkflowAdmin

        Public Sub AdminItems(ParamArray pages As String())
            Dim menu As Menu = DrataVia.Menu.Management.MenuConfig.GetInfobyAlias("admin")
            If menu Is Nothing OrElse menu.Id < 1 Then
                menu = New Menu With {.MenuAlias = "admin", .Readers = "", .Editors = "", .Languages = ""}
                menu.Id = DrataVia.Menu.Management.MenuConfig.Add(menu)
            End If
            For Each page In pages
                If Not DrataVia.Menu.Management.MenuItem.List("admin", page).Any() Then
                    DrataVia.Menu.Management.MenuItem.Add(New MenuItem With {.ParentMenu = menu, .Hierarchy = "900", .Name = IO.Path.GetFileNameWithoutExtension(page), .Url = page, .Readers = ""})
                End If
            Next
        End Sub

    End Module

End Namespace
