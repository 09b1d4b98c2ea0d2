' Presents the platform's user accounts as read-only phone book entries through the UserBookBase
' contract. Queries run against UserComplete records, and every result passes through ToBookItem,
' which copies names, contact data and the optional Complement details into a plain UserBookItem.
' Listing filters in two stages: search, grouping and system-user conditions go into the database
' query, while the enabled check runs afterwards in memory against UserManager.
Imports DrataVia.Objects
Imports DrataVia.AccessManagement
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports DrataVia.Library.CacheManagement
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.BaseModules.Management.UserBook

Friend Class UserBookMembers
    Inherits UserBookBase

#Region " public methods "

    ''' <summary>
    ''' A missing user yields Nothing, because ToBookItem returns Nothing for a null record.
    ''' </summary>
    Public Overrides Function Read(id As Integer) As UserBookItem

        Return ToBookItem(DBContext.GetItem(Of UserComplete)(id))

    End Function


    Public Overrides Function List(settings As UserBookSettings, search As String, grouping As String) As IEnumerable(Of UserBookItem)
        Dim groupSearchFilter As FilterItem = Nothing
        Dim orderBy As List(Of ISortCriteria) = Sort.CreateSortList("FullName")

        If Not String.IsNullOrWhiteSpace(search) Then
            groupSearchFilter = Filter.CreateFilter(Expressions.CreateFilter("FullName", IListFilter.CompareType.LikeContains, String.Format("%{0}%", search)))
        End If

        groupSearchFilter = SetGroupingFilter(settings, groupSearchFilter, grouping)

        ' System users are left out unless the settings ask for them.
        If Not settings.ListSystemUsers Then
            groupSearchFilter = AddFilter(groupSearchFilter, Expressions.CreateFilter("SystemUser", IListFilter.CompareType.Equals, False))
        End If

        ' The query result is cached as a collection, but the in-memory enabled filter below still
        ' runs on each call.
        Dim baseBookItems As IEnumerable(Of UserComplete) = DBContext.ListItems(Of UserComplete)(orderBy, groupSearchFilter, Cache:=CacheType.Collection)

        If Not settings.ListInactiveUsers Then
            ' This makes one UserManager lookup per user; a user the lookup cannot find gives no
            ' value and is dropped.
            baseBookItems = baseBookItems.Where(Function(u) IsUserEnabled(u)).ToArray
        End If

        Return baseBookItems.Select(Function(u) ToBookItem(u)).ToArray

    End Function

#End Region

#Region " private methods "

    Private Function IsUserEnabled(user As UserComplete)
        Return UserManager.FindUser("Id", user.Id.ToString)?.IsApproved
    End Function

    ''' <summary>
    ''' Area grouping has no mapping here and falls through to an empty string, like any unknown
    ''' option.
    ''' </summary>
    Protected Overrides Function GetGroupFieldName(settings As UserBookSettings) As String

        Select Case settings.Grouping
            Case UserBookSettings.GroupByOptions.FirstLetter
                Return "FullName"

            Case UserBookSettings.GroupByOptions.Company
                Return "Company"

            Case Else
                Return String.Empty
        End Select

    End Function

    Private Function ToBookItem(usr As UserComplete) As UserBookItem

        If usr IsNot Nothing Then

            ' Complement may be absent; the null-conditional reads then leave area, extension,
            ' phones and job title as Nothing.
            Dim book As New UserBookItem With {
                .Id = usr.Id,
                .Name = usr.FullName,
                .Company = usr.Company,
                .Area = usr.Complement?.Area,
                .Extension = usr.Complement?.Extention,
                .Email = usr.Email,
                .HomeTelephone = usr.Complement?.PhoneHome,
                .MobileTelephone = usr.Complement?.PhoneMobile,
                .WorkTelephone = usr.Complement?.PhoneWork,
                .JobTitle = usr.Complement?.JobTitle
            }
            Return book

        Else
            Return Nothing
        End If
    End Function

#End Region

End Class
