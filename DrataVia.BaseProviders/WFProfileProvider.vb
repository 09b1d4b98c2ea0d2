' Stores ASP.NET profile properties for each framework user as one Profile record keyed by the
' user's Id. The record holds a "|"-separated list of property names, a matching list of
' serialized values and a LastUpdate time. GetPropertyValues and SetPropertyValues convert between
' that record and the settings collections, and both go through LoadProfile, which resolves the
' user name and creates an empty record on first access. The listing, counting and search
' overrides all call ListProfiles, which builds a data filter from an inactivity date and a
' user-name pattern and returns one page plus a total count. Failures are raised as monitoring
' events and rethrown as ProviderException with a localized message.
Imports WFInterfaces = DrataVia.Objects.Interfaces
Imports WFObjects = DrataVia.Objects
Imports DrataVia.AccessManagement.AdvancedManagement
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports System.Configuration
Imports System.Web.Profile
Imports System.Web
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Library.CacheManagement

Public Class WFProfileProvider
    Inherits System.Web.Profile.ProfileProvider

    ''' <summary>
    ''' The application name is fixed, and values assigned through the setter are discarded, so
    ''' every caller sees the same name whatever the configuration says.
    ''' </summary>
    Public Overrides Property ApplicationName() As String
        Get
            Return "WFFramework"
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    'ShortCuts
    Private _ProviderName As String = "WFProfileProvider"
    ''' <summary>
    ''' Supplies the localized "notfound" and "errormessage" texts placed in every ProviderException
    ''' this class throws.
    ''' </summary>
    Private ProviderMessages As New LocalGlossary()
    ''' <summary>
    ''' Key used to read the user name out of the SettingsContext in GetPropertyValues.
    ''' </summary>
    Private Const UsernameField As String = "UserName"

    'Config Values
    Private Function GetConfigValue(configValue As String, defaultValue As String) As String
        If String.IsNullOrEmpty(configValue) Then
            Return defaultValue
        End If
        Return configValue
    End Function

    'User Profile Helpers
#Region "User Profile Helpers"
    ''' <summary>
    ''' Returns the stored profile for a user name, creating and saving an empty one if none exists,
    ''' so on success the result is never Nothing. The deletion paths call this too, so a user with
    ''' no record first gets one added and then removed. A CustomException is reported with the
    ''' "notfound" message and any other error with "errormessage"; both keep the original as the
    ''' inner exception.
    ''' </summary>
    Private Function LoadProfile(UserName As String) As WFObjects.Profile
        Try
            ' The name passes through User.ParseNumericLogin before the user lookup; the resulting
            ' user's Id, not the name, is what keys the profile.
            UserName = User.ParseNumericLogin(UserName)
            Dim CurrentUser As WFInterfaces.IUserBase = UserBaseManager.GetUser(UserName, Nothing, True)
            ' Read through the application-level cache by user Id, the same key DeleteProfile uses
            ' as text.
            Dim ProfileInfo As WFObjects.Profile = DBContext.GetItem(Of WFObjects.Profile)(CurrentUser.Id, Nothing, Nothing, CacheType.Application)
            If ProfileInfo Is Nothing Then
                ' A new record has empty name and value strings. GetPropertyValues splits "" into
                ' one empty name paired with one empty value, which matches no real setting.
                ProfileInfo = New WFObjects.Profile
                With ProfileInfo
                    .LastUpdate = Now
                    .PropertyNames = String.Empty
                    .PropertyValues = String.Empty
                    .UserId = CurrentUser.Id
                    DBContext.AddItem(ProfileInfo, Nothing)
                End With
            End If
            Return ProfileInfo
        Catch ce As CustomException
            Events.Raise(EventTypes.Miscellaneous, "WFProfileProvider", ce.ToString, EventCodes.ProfilerProvidersError, Nothing)
            Throw New System.Configuration.Provider.ProviderException(ProviderMessages.GetText("notfound", Nothing), ce)
        Catch ex As System.Exception
            Events.Raise(EventTypes.Miscellaneous, "WFProfileProvider", ex.ToString, EventCodes.ProfilerProvidersError, Nothing)
            Throw New System.Configuration.Provider.ProviderException(ProviderMessages.GetText("errormessage", Nothing), ex)
        End Try

    End Function
    ''' <summary>
    ''' Writes the whole record back; any failure is logged and rethrown as a ProviderException with
    ''' the generic message.
    ''' </summary>
    Private Sub UpdateProfile(ProfileInfo As WFObjects.Profile)
        Try
            DBContext.UpdateItem(ProfileInfo, Nothing)
        Catch ex As System.Exception
            Events.Raise(EventTypes.Miscellaneous, "WFProfileProvider", ex.ToString, EventCodes.ProfilerProvidersError, Nothing)
            Throw New System.Configuration.Provider.ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try

    End Sub
    ''' <summary>
    ''' Deletes the profile record whose key is the given user Id, passed as text.
    ''' </summary>
    Private Sub DeleteProfile(UserId As Integer)
        Try
            DBContext.DeleteItem(Of WFObjects.Profile)(UserId.ToString, String.Empty, False)
        Catch ex As System.Exception
            Events.Raise(EventTypes.Miscellaneous, "WFProfileProvider", ex.ToString, EventCodes.ProfilerProvidersError, Nothing)
            Throw New System.Configuration.Provider.ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try

    End Sub

    ''' <summary>
    ''' Builds one SettingsPropertyValue per requested property with no value assigned, so ASP.NET
    ''' supplies each property's configured default when it is read.
    ''' </summary>
    Private Function GetDefaultPropertyValues(collection As SettingsPropertyCollection) As SettingsPropertyValueCollection
        Dim defaultValues As New SettingsPropertyValueCollection
        For Each Setting As SettingsProperty In collection
            defaultValues.Add(New SettingsPropertyValue(Setting))
        Next
        Return defaultValues
    End Function

    ''' <summary>
    ''' Maps stored records to ProfileInfo entries for the paged listing results; a CustomException
    ''' is reported as "notfound" without raising an event.
    ''' </summary>
    Private Function GetProfilesFromVO(ValueObjectCollection As IEnumerable(Of WFObjects.Profile)) As ProfileInfoCollection
        Try
            Dim newProfileCollection As New ProfileInfoCollection()
            For i As Integer = 0 To ValueObjectCollection.Count - 1
                Dim profileItem As WFObjects.Profile = ValueObjectCollection.ElementAtOrDefault(i)

                ' The user name comes from UserBaseManager and the entry is never anonymous.
                ' LastUpdate serves as both the last activity and the last update time, and the
                ' size is the character length of the serialized values string.
                newProfileCollection.Add(New ProfileInfo(UserBaseManager.GetUserName(profileItem.UserId, True), False, profileItem.LastUpdate.Value, profileItem.LastUpdate.Value, profileItem.PropertyValues.Length))
                profileItem = Nothing
            Next

            Return newProfileCollection
        Catch cex As CustomException 'not found
            Throw New System.Configuration.Provider.ProviderException(ProviderMessages.GetText("notfound", Nothing))
        Catch ex As System.Exception
            Events.Raise(EventTypes.Miscellaneous, "WFProfileProvider", ex.ToString, EventCodes.ProfilerProvidersError, Nothing)
            Throw New System.Configuration.Provider.ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try
    End Function

    ''' <summary>
    ''' Shared engine for the find, list and count overrides. It returns one page of profiles and
    ''' sets totalRecords to the count of all matches. A pageSize of 0 skips building the page but
    ''' still sets the count.
    ''' </summary>
    Private Function ListProfiles(pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer, Optional ByVal authenticationOption As ProfileAuthenticationOption = ProfileAuthenticationOption.All, Optional ByVal usernameToMatch As String = Nothing, Optional ByVal userInactiveSinceDate As Date? = Nothing) As ProfileInfoCollection
        ' Profiles here belong to registered users, so an anonymous-only request returns Nothing
        ' and leaves totalRecords unchanged.
        If (authenticationOption = ProfileAuthenticationOption.Anonymous) Then
            Return Nothing
        End If

        Dim newProfileCollection As New ProfileInfoCollection()


        Try
            Dim f As FilterItem = Nothing

            ' Inactive means LastUpdate strictly earlier than the given date.
            If userInactiveSinceDate.HasValue AndAlso userInactiveSinceDate IsNot Nothing Then
                f = New FilterItem(Expressions.CreateFilter("LastUpdate", IListFilter.CompareType.is_less_than, userInactiveSinceDate, True))
            End If

            ' A user-name pattern is resolved to user Ids first, because profile records hold only
            ' UserId and not the name.
            If (Not String.IsNullOrWhiteSpace(usernameToMatch)) Then
                Dim userIds As String = String.Empty
                Dim users As IEnumerable(Of WFInterfaces.IUserBase)

                'Get A list of All users that should be included
                Dim uf As FilterItem
                ' The pattern is matched with a like comparison against WinLogon under Windows
                ' authentication and against Login otherwise.
                If Settings.IsWindowsAuthentication Then
                    uf = New FilterItem(Expressions.CreateFilter("WinLogon", IListFilter.CompareType.like_item, usernameToMatch, True))
                Else
                    uf = New FilterItem(Expressions.CreateFilter("Login", IListFilter.CompareType.like_item, usernameToMatch, True))
                End If

                'Use user object
                users = UserBaseManager.ListUsers(Nothing, uf, 0, 0, Nothing)

                'Build OR filter for user id results
                For Each user As WFInterfaces.IUserBase In users
                    ' Ids are joined with ";" as the separator, so users 4 and 9 give "4;9", while
                    ' a single user gives "4" with no separator.
                    If (Not String.IsNullOrWhiteSpace(userIds)) Then
                        userIds &= ";"
                    End If
                    userIds &= user.Id
                Next

                'Only add matching userIds if we have valid user ids
                If (Not String.IsNullOrWhiteSpace(userIds)) Then
                    ' A separator means two or more Ids and an IN filter on UserId; otherwise the
                    ' single Id is parsed back to an integer for an equality filter. If an
                    ' inactivity filter already exists, the user condition goes into its AndFilter
                    ' so both must hold.
                    If (userIds.IndexOf(";") > 0) Then
                        'handle multi users
                        If f IsNot Nothing Then
                            f.AndFilter.Add(New FilterItem(Expressions.CreateInFilter("UserId", userIds, ";", False)))
                        Else
                            f = New FilterItem(Expressions.CreateInFilter("UserId", userIds, ";", False))
                        End If
                    Else
                        'handle only single user
                        If f IsNot Nothing Then
                            f.AndFilter.Add(New FilterItem(Expressions.CreateFilter("UserId", IListFilter.CompareType.is_equal_to, Int32.Parse(userIds), True)))
                        Else
                            f = New FilterItem(Expressions.CreateFilter("UserId", IListFilter.CompareType.is_equal_to, Int32.Parse(userIds), True))
                        End If

                    End If
                Else
                    'No user matches the pattern, so no profile matches
                    totalRecords = 0
                    ' Returning here stops the query from running with only the date filter or
                    ' none, which would match other users' profiles.
                    Return newProfileCollection
                End If

            End If

            ' The offset is pageSize * pageIndex, so pageIndex 2 with pageSize 10 skips 20 records
            ' and returns records 21 to 30.
            Dim profileCollection As IEnumerable(Of WFObjects.Profile) = DBContext.ListItems(Of WFObjects.Profile)(Nothing, f, Nothing, pageSize, pageSize * pageIndex, Nothing, True, CacheType.Application)
            ' totalRecords is the count of all profiles matching the filter, not only this page.
            totalRecords = DBContext.CountItems(Of WFObjects.Profile)(f, True, CacheType.Application)


            If totalRecords <= 0 Then
                Return newProfileCollection
            End If

            ' A zero page size is how GetNumberOfInactiveProfiles asks for the count alone.
            If (pageSize = 0) Then
                Return newProfileCollection
            End If

            newProfileCollection = GetProfilesFromVO(profileCollection)


        Catch ex As System.Exception
            Events.Raise(EventTypes.Miscellaneous, "WFProfileProvider", ex.ToString, EventCodes.ProfilerProvidersError, Nothing)
            Throw New System.Configuration.Provider.ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try
        Return newProfileCollection
    End Function

    ''' <summary>
    ''' Provider initialization.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <param name="config"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Initialize(name As String, config As System.Collections.Specialized.NameValueCollection)
        ' A missing configuration collection is rejected before any state changes.
        If config Is Nothing Then
            Throw New ArgumentNullException("config")
        End If

        ' An empty or missing name keeps the default provider name.
        If name IsNot Nothing AndAlso name.Length > 0 Then
            _ProviderName = name
        End If

        ' Replaces a missing or empty description so the base class receives a readable one.
        If String.IsNullOrEmpty(config("description")) Then
            config.Remove("description")
            config.Add("description", "DrataVia Framework Profile Provider")
        End If

        MyBase.Initialize(name, config)
    End Sub

#End Region

    ' See MSDN docs for all overrides

    ''' <summary>
    ''' remove profiles that match criteria
    ''' </summary>
    ''' <param name="authenticationOption"></param>
    ''' <param name="userInactiveSinceDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function DeleteInactiveProfiles(authenticationOption As ProfileAuthenticationOption, userInactiveSinceDate As Date) As Integer
        Try
            ' Profiles from this store are never anonymous, so an anonymous-only request
            ' deletes none. Otherwise only LastUpdate is filtered.
            If (authenticationOption = ProfileAuthenticationOption.Anonymous) Then
                Return 0
            End If
            Dim filter As New FilterItem(Expressions.CreateFilter("LastUpdate", IListFilter.CompareType.is_less_than, userInactiveSinceDate, True))

            ' Loads the matching records, then deletes each one individually; the returned number
            ' is the count of that loaded set.
            Dim uvc As IEnumerable(Of WFObjects.Profile) = DBContext.ListItems(Of WFObjects.Profile)(Nothing, filter, Nothing, 0, 0, Nothing, True, CacheType.Application)

            'do a for-each with Delete
            For Each vo As WFObjects.Profile In uvc
                DBContext.DeleteItem(Of WFObjects.Profile)(vo, Nothing, False)
            Next

            Return uvc.Count
        Catch ex As System.Exception
            Events.Raise(EventTypes.Miscellaneous, "WFProfileProvider", ex.ToString, EventCodes.ProfilerProvidersError, Nothing)
            Throw New System.Configuration.Provider.ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try
    End Function

    ''' <summary>
    ''' Deletes Profiles from provider by username
    ''' </summary>
    ''' <param name="usernames"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function DeleteProfiles(usernames() As String) As Integer
        Try
            Dim ProfileInfo As WFObjects.Profile
            Dim ProfilesDeleted As Integer = 0

            ' Each name goes through LoadProfile, so any failure for one name stops the loop and
            ' leaves earlier deletions in place.
            For i As Integer = 0 To UBound(usernames)
                ProfileInfo = LoadProfile(usernames(i))
                ' Only records with a positive UserId are deleted and counted.
                If ProfileInfo IsNot Nothing AndAlso ProfileInfo.UserId > 0 Then
                    DeleteProfile(ProfileInfo.UserId)
                    ProfilesDeleted += 1
                End If
            Next
            Return ProfilesDeleted
        Catch ex As System.Exception
            Events.Raise(EventTypes.Miscellaneous, "WFProfileProvider", ex.ToString, EventCodes.ProfilerProvidersError, Nothing)
            Throw New System.Configuration.Provider.ProviderException(ProviderMessages.GetText("errormessage", Nothing), ex)
        End Try
    End Function

    ''' <summary>
    ''' Deletes profiles from provider by the provided ProfileInfoCollection
    ''' </summary>
    ''' <param name="profiles"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function DeleteProfiles(profiles As ProfileInfoCollection) As Integer
        Try
            Dim ProfileInfo As WFObjects.Profile
            Dim ProfilesDeleted As Integer = 0

            ' Follows the same per-user flow as the array overload, using each entry's UserName.
            For Each item As ProfileInfo In profiles
                ProfileInfo = LoadProfile(item.UserName)
                If ProfileInfo.UserId > 0 Then
                    DeleteProfile(ProfileInfo.UserId)
                    ProfilesDeleted += 1
                End If
            Next

            Return ProfilesDeleted
        Catch ex As System.Exception
            Events.Raise(EventTypes.Miscellaneous, "WFProfileProvider", ex.ToString, EventCodes.ProfilerProvidersError, Nothing)
            Throw New System.Configuration.Provider.ProviderException(ProviderMessages.GetText("errormessage", Nothing), ex)
        End Try
    End Function

    ''' <summary>
    ''' This override and the three after it pass their arguments straight to ListProfiles; an
    ''' argument a method does not take becomes no user-name pattern or no inactivity date.
    ''' </summary>
    Public Overrides Function FindInactiveProfilesByUserName(authenticationOption As ProfileAuthenticationOption, usernameToMatch As String, userInactiveSinceDate As Date, pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Return ListProfiles(pageIndex, pageSize, totalRecords, authenticationOption, usernameToMatch, userInactiveSinceDate)
    End Function

    Public Overrides Function FindProfilesByUserName(authenticationOption As ProfileAuthenticationOption, usernameToMatch As String, pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Return ListProfiles(pageIndex, pageSize, totalRecords, authenticationOption, usernameToMatch)
    End Function

    Public Overrides Function GetAllInactiveProfiles(authenticationOption As ProfileAuthenticationOption, userInactiveSinceDate As Date, pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Return ListProfiles(pageIndex, pageSize, totalRecords, authenticationOption, Nothing, userInactiveSinceDate)
    End Function

    Public Overrides Function GetAllProfiles(authenticationOption As ProfileAuthenticationOption, pageIndex As Integer, pageSize As Integer, ByRef totalRecords As Integer) As ProfileInfoCollection
        Return ListProfiles(pageIndex, pageSize, totalRecords, authenticationOption)
    End Function

    Public Overrides Function GetNumberOfInactiveProfiles(authenticationOption As ProfileAuthenticationOption, userInactiveSinceDate As Date) As Integer
        Dim totalRecords As Integer = 0
        ' A zero page size makes ListProfiles report only the count through totalRecords; the
        ' returned collection is ignored.
        ListProfiles(0, 0, totalRecords, authenticationOption, Nothing, userInactiveSinceDate)

        Return totalRecords
    End Function

    ''' <summary>
    ''' Get User Profile for logged in user
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetPropertyValues(context As SettingsContext, collection As SettingsPropertyCollection) As SettingsPropertyValueCollection
        Try
            Dim UserName As String = CType(context(UsernameField), String)
            ' Unauthenticated requests get default values and nothing is loaded.
            If Not CType(context("IsAuthenticated"), Boolean) Then Return GetDefaultPropertyValues(collection)
            ' For an authenticated user this may create the record on first read.
            Dim ProfileInfo As WFObjects.Profile = LoadProfile(UserName)
            If ProfileInfo.UserId = 0 Then
                Return GetDefaultPropertyValues(collection)
            End If
            ' Names and values are stored as parallel "|"-separated lists ending in "|". For
            ' example, "Theme|Lang|" and "Dark|en|" each split into three items, the last one
            ' empty. The loop below pairs them by position, so both lists must have the same
            ' count.
            Dim names() As String = ProfileInfo.PropertyNames.Split(CChar("|"))
            Dim values() As String = ProfileInfo.PropertyValues.Split(CChar("|"))

            Dim cProfile As New Dictionary(Of String, String)
            ' A name repeated in the stored list makes Dictionary.Add throw, which surfaces as a
            ' ProviderException.
            For i As Integer = 0 To UBound(names)
                cProfile.Add(names(i), values(i))
            Next

            Dim SettingsPropertyValueColl As New SettingsPropertyValueCollection
            Dim SettingsPropertyValue As SettingsPropertyValue
            ' The result follows the requested collection, not the stored list. Stored names that
            ' were not requested are ignored, and requested names that were not stored keep their
            ' defaults.
            For Each Setting As SettingsProperty In collection
                SettingsPropertyValue = New SettingsPropertyValue(Setting)
                If cProfile.ContainsKey(Setting.Name) Then
                    ' Converts the stored text back to the property's declared type, using the
                    ' same SerializeAs mode that SetPropertyValues used to write it.
                    SettingsPropertyValue.PropertyValue = Library.Objects.GetObjectFromString(SettingsPropertyValue.Property.PropertyType, SettingsPropertyValue.Property.SerializeAs, cProfile(Setting.Name))
                    ' Marks the value as already deserialized, so ASP.NET uses PropertyValue
                    ' directly instead of deserializing again.
                    SettingsPropertyValue.Deserialized = True
                End If
                SettingsPropertyValueColl.Add(SettingsPropertyValue)

            Next

            Return SettingsPropertyValueColl
        Catch ex As System.Exception
            Events.Raise(EventTypes.Miscellaneous, "Profile Provider", ex.ToString, EventCodes.ProviderMiscellaneousError, ex)
            Throw New System.Configuration.Provider.ProviderException(ProviderMessages.GetText("errormessage", Nothing), ex)
        End Try
    End Function

    ''' <summary>
    ''' Save provider values for current logged in user
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="properties"></param>
    ''' <remarks></remarks>
    Public Overrides Sub SetPropertyValues(context As SettingsContext, properties As SettingsPropertyValueCollection)
        Try
            Dim Username As String = CType(context("UserName"), String)
            Dim IsAuthenticated As Boolean = CType(context("IsAuthenticated"), Boolean)
            ' Contexts that are anonymous or have no user name are ignored silently, and nothing
            ' is saved for them.
            If (String.IsNullOrEmpty(Username) OrElse Not IsAuthenticated) Then Exit Sub

            Dim ProfileInfo As WFObjects.Profile = LoadProfile(Username)
            Dim strNames, strValues As String
            strNames = String.Empty
            strValues = String.Empty

            ' Both strings are rebuilt from this collection alone, so the save replaces everything
            ' stored before. Each name is trimmed and every entry is followed by "|". Reading
            ' pairs the items by position, so neither a name nor a serialized value may contain
            ' "|".
            For Each Setting As SettingsPropertyValue In properties
                strNames = strNames & Setting.Name.Trim & "|"
                strValues = strValues & Library.Objects.ConvertObjectToString(Setting.PropertyValue, Setting.Property.SerializeAs) & "|"
            Next

            If ProfileInfo Is Nothing OrElse ProfileInfo.UserId = 0 Then
                ProfileInfo = New WFObjects.Profile
            End If
            ' Refreshing LastUpdate is what keeps this profile out of the inactive-profile queries
            ' and deletions that compare against it.
            ProfileInfo.LastUpdate = Now
            ProfileInfo.PropertyNames = strNames
            ProfileInfo.PropertyValues = strValues
            UpdateProfile(ProfileInfo)
        Catch ex As System.Exception
            Events.Raise(EventTypes.Miscellaneous, "Profile Provider", ex.ToString, EventCodes.ProviderMiscellaneousError, ex)
            Throw New System.Configuration.Provider.ProviderException(ProviderMessages.GetText("errormessage", Nothing))
        End Try
    End Sub


End Class
