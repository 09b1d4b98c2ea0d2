' Supplies portal, area and page lists filtered by what the current user may administer or read.
' Each function loads items through the Management list calls, sorted by name or title. It keeps
' only those that pass role checks from Security.User.IsInRoles, while categories other than the
' admin ones return everything.
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.ValdaRex.PortalCore.Security

Namespace Lists

Public Class Portal
    ''' <summary>
    ''' Keeps a portal unless the area check runs and finds no area the user administers. The check
    ''' runs when forceCheckEvenForSiteAdmin is set, or in admin mode for a user who is not the
    ''' portal's admin. For example, in admin mode a non-admin who administers one area of the
    ''' portal sees it, and one who administers none does not.
    ''' </summary>
    Public Shared Function LoadPortals(forceCheckEvenForSiteAdmin As Boolean, adminMode As Boolean) As IEnumerable(Of ValueObjects.Portal)
        Dim portals As IEnumerable(Of ValueObjects.Portal) = Management.Portal.List(New List(Of Interfaces.ISortCriteria)(New Interfaces.ISortCriteria() {Sort.CreateSortCriteria("Name", True)}), Nothing).OfType(Of ValueObjects.Portal)()
        Dim retPortals As New List(Of DrataVia.ValdaRex.ValueObjects.Portal)
        For Each portalItem As ValueObjects.Portal In portals
            ' Portal -1 is taken directly for roles -1 or -5; otherwise it goes through the same
            ' area check as any portal.
            If portalItem.Id = -1 AndAlso User.IsInRoles("-1;-5", True, False) Then
                retPortals.Add(portalItem)
            Else
                Dim readerForThisPortal As Boolean = False
                If (forceCheckEvenForSiteAdmin OrElse (adminMode And Not User.IsInRoles(portalItem.AdminId, True, False))) Then
                    Dim areas As IEnumerable(Of ValueObjects.Area) = Management.Area.List(Nothing, Nothing, portalItem.Id).OfType(Of ValueObjects.Area)()
                    Dim readerForAnyArea As Boolean = False
                    For Each areaItem As ValueObjects.Area In areas
                        If User.IsInRoles(areaItem.AdminId, forceCheckEvenForSiteAdmin, True) Then
                            readerForAnyArea = True
                            Exit For
                        End If
                        ' Area 1 also counts for role -7, even when the user is not its admin.
                        If areaItem.Id = 1 AndAlso User.IsInRoles(-7, forceCheckEvenForSiteAdmin, False) Then
                            readerForAnyArea = True
                            Exit For
                        End If
                    Next
                    ' Despite the name, True here means the user has no qualifying area and the
                    ' portal is dropped.
                    readerForThisPortal = Not readerForAnyArea
                End If
                If Not readerForThisPortal Then retPortals.Add(portalItem)
            End If
        Next
        Return retPortals
    End Function

    Public Overloads Shared Function GetAreas(category As String, portalId As Integer) As ArrayList
        Dim retAreas As New ArrayList
        ' A portal id of 0 returns an empty list.
        If portalId <> 0 Then
            Dim areas As ArrayList = Management.Area.List(New List(Of Interfaces.ISortCriteria) From {Sort.CreateSortCriteria("Name", True)}, Nothing, portalId)
            For i As Short = 0 To CShort(areas.Count - 1)
                ' For AdminArea, keeps areas the user administers plus area 1 for role -7; any
                ' other category keeps every area.
                If category = "AdminArea" And User.IsInRoles(CType(areas.Item(i), ValueObjects.Area).AdminId, True, False) Then
                    retAreas.Add(areas.Item(i))
                ElseIf category = "AdminArea" AndAlso CType(areas.Item(i), ValueObjects.Area).Id = 1 AndAlso User.IsInRoles(-7, True, False) Then
                    retAreas.Add(areas.Item(i))
                ElseIf category <> "AdminArea" Then
                    retAreas.Add(areas.Item(i))
                End If
            Next
        End If
        Return retAreas
    End Function

    Public Overloads Shared Function GetPages(category As String, areaId As Integer) As ArrayList
        Dim retPages As New ArrayList
        If areaId <> 0 Then
            Dim orders As New List(Of Interfaces.ISortCriteria)
            orders.Add(Sort.CreateSortCriteria("Title", True))
            Dim filters As New List(Of FilterItem)
            ' Only published, non-system pages are listed.
            filters.Add(Filter.CreateFilter(Expressions.CreateFilter("Published", Interfaces.IListFilter.CompareType.Equal, True, True)))
            filters.Add(Filter.CreateFilter(Expressions.CreateFilter("SystemPage", Interfaces.IListFilter.CompareType.Equal, False, True)))
            Dim pages As ArrayList = Management.PortalPage.List(orders, filters, areaId)
            For i As Short = 0 To CShort(pages.Count - 1)
                ' For AdminPage, a page is kept when the user is in its Readers roles; any other
                ' category keeps every page.
                If category = "AdminPage" And User.IsInRoles(CType(pages.Item(i), ValueObjects.PortalPage).Readers, True, False) Then
                    retPages.Add(pages.Item(i))
                ElseIf category <> "AdminPage" Then
                    retPages.Add(pages.Item(i))
                End If
            Next
        End If
        Return retPages
    End Function

End Class
End Namespace
