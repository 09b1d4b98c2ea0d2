' Serves paged, searchable lists of roles, role groups and users as JSON for Telerik RadComboBox
' requests, and builds the URL path those requests use. GetHandlerMethod encodes the method name,
' owner id, admin flag, include-global flag, an exclude list and an encrypted include list as
' slash-separated segments, and PrepareItemsList swaps long lists for a cache key. ProcessRequest
' splits PathInfo back into those segments, restores cached lists through RecoverItemsList, reads
' the combo box context from the JSON body, dispatches to GetRoles, GetRoleGroups or GetUsers, and
' writes the serialized result. Both URL building and request handling first check the configured
' role setting. Each list method builds an ANDed filter, takes ten items from the client's offset,
' and sets the end-of-items flag and count message.
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Web
Imports System.Web.Caching
Imports DrataViaAccessManagement = DrataVia.AccessManagement
Imports DMPAttributes = DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.JSon.JsonContractSerializer
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports Telerik.Web.UI
Imports DrataVia.Monitoring
Imports DrataVia.Library

Public Class AccessControlHandler

    Implements IHttpHandler

    ''' <summary>
    ''' Used only to fetch the "itemmsg" format text for the count message; it is the handler's only
    ''' field, so a reused instance shares it across requests.
    ''' </summary>
    Dim _Glossary As New DrataVia.ServerControls.LocalGlossary()

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            ' Allows ASP.NET to reuse one instance; all per-request data is kept in locals and
            ' parameters.
            Return True
        End Get
    End Property

    ' This methods deals with the generation of the URL for consuming service requests
    Public Shared Function GetHandlerMethod(methodName As String, Optional ownerId As Integer = 0, Optional admMode As Boolean = False, Optional includeGlobal As Boolean = True, Optional disableItems As String = Nothing, Optional includeItems As String = Nothing) As String

        ' The setting holds a semicolon-separated role list, and the default applies when it is
        ' absent. A blank value skips the check entirely; otherwise a caller failing IsInRoles
        ' gets an empty string instead of a URL.
        Dim urlHandler As String = Settings.GetSetting(Of String)("Lorvavex.Security.AccessControlHandlerRoles", "-7;-4;-5;-3;-2;-1")

        If Not String.IsNullOrWhiteSpace(urlHandler) Then

            Dim accessAllowed As Boolean = DrataViaAccessManagement.Security.IsInRoles(urlHandler)
            If Not accessAllowed Then
                Return String.Empty
            End If

        End If

        ' Names are matched case-insensitively here, but the segment written below always uses
        ' fixed casing, which ProcessRequest compares exactly; "getusers" becomes "GetUsers/".
        If methodName.ToLower <> "getroles" AndAlso methodName.ToLower <> "getrolegroups" AndAlso methodName.ToLower <> "getusers" Then
            Throw New Exception("The method is not implemented by AccessControlHandler")
        End If

        Dim urlMethod As New StringBuilder()

        If methodName.ToLower() = "getroles" Then
            urlMethod.Append("GetRoles/")
        ElseIf methodName.ToLower() = "getrolegroups" Then
            urlMethod.Append("GetRoleGroups/")
        Else
            urlMethod.Append("GetUsers/")
        End If

        ' Booleans are written as "True"/"False" so CBool can parse them back in ProcessRequest;
        ' GetHandlerMethod("GetRoles", 5) yields "GetRoles/5/False/True/null/null".
        urlMethod.AppendFormat("{0}/{1}/{2}/", ownerId, admMode, includeGlobal)

        'Handle Disable Items
        If Not String.IsNullOrWhiteSpace(disableItems) Then
            ' The exclude list goes into the URL unencrypted, or as a cache key when it exceeds
            ' 180 characters.
            urlMethod.Append(PrepareItemsList(disableItems))
        Else
            ' The literal "null" keeps the segment count fixed; ProcessRequest turns it back into
            ' an empty string.
            urlMethod.Append("null")
        End If
        urlMethod.Append("/")

        'Handle Include Items
        If Not String.IsNullOrWhiteSpace(includeItems) Then
            ' The include list is encrypted before the length check, so the 180-character limit
            ' applies to the encrypted text; only GetRoles receives and decrypts it.
            urlMethod.Append(PrepareItemsList(Encryption.EncQueryStr(includeItems)))
        Else
            urlMethod.Append("null")
        End If

        Return urlMethod.ToString()
    End Function

    ' This method deals with items in URL. Parameters are passed by URL 
    ' but there is a limit of characters counting two items generate a overflow ( ex 35000 users )
    ' In order to avoid this problem and generate no problems generating the URL (technically the produced URL)
    ' If the list is bigger than 180 characters, then the elements are saved in Server cache 
    ' and a key generated is returned in order to use that key to trace cache and retrieve the list 
    Private Shared Function PrepareItemsList(items As String) As String
        Dim context As HttpContext = HttpContext.Current
        ' Lists of 180 characters or fewer, or any list when there is no HttpContext, stay inline;
        ' longer ones are stored under "ACH=" plus a new GUID.
        If context IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(items) AndAlso items.Length > 180 Then
            Dim key As String = $"ACH={Guid.NewGuid()}"
            ' Sliding expiration keeps the entry while it is read at least every 20 minutes; once
            ' it expires, RecoverItemsList returns an empty string and the list is silently
            ' dropped.
            context.Cache.Add(key, items, Nothing, Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(20), CacheItemPriority.Normal, Nothing)
            Return key
        Else
            Return items
        End If
    End Function


    ' This method is used on service side in order to recover an item list
    ' previously save in cache in order to avoid length limits testing and URL overflow 
    Private Shared Function RecoverItemsList(key As String) As String
        Dim context As HttpContext = HttpContext.Current
        ' Only values starting with "ACH=" are treated as keys; raw lists and "null" pass through
        ' unchanged, and a missing cache entry becomes an empty string.
        If context IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(key) AndAlso key.StartsWith("ACH=") Then
            Return If(context.Cache(key)?.ToString(), String.Empty)
        Else
            Return key
        End If
    End Function

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest

        ' Holds the serialized response; it stays Nothing whenever any step throws, so the client
        ' then gets an empty body with status 200.
        Dim ms As IO.Stream = Nothing

        Dim application As HttpApplication = context.ApplicationInstance
        Dim request As System.Web.HttpRequest = context.Request
        Dim response As HttpResponse = context.Response
        Try

            Dim js As New DrataVia.Library.JSon.JsonContractSerializer()
            ' Rewinds the body so the deserializer reads it from the start even if it was read
            ' earlier in the pipeline.
            request.InputStream.Position = 0

            Dim pathInfoList As New List(Of String)
            ' PathInfo begins with "/", so element 0 is empty and the method name sits at index 1:
            ' "/GetRoles/5/False/True/null/null" splits into "", "GetRoles", "5", "False", "True",
            ' "null", "null".
            pathInfoList.AddRange(request.PathInfo.Split("/"c))

            Dim urlHandler As String = Settings.GetSetting(Of String)("Lorvavex.Security.AccessControlHandlerRoles", "-7;-4;-5;-3;-2;-1")
            If Not String.IsNullOrWhiteSpace(urlHandler) Then
                Dim accessAllowed As Boolean = DrataViaAccessManagement.Security.IsInRoles(urlHandler)
                If Not accessAllowed Then
                    ' The denial is caught below and only logged, so the caller sees an empty 200
                    ' response rather than an error status.
                    Throw New Exception("Access Denied ! - " & request.PathInfo)
                End If
            End If

            Select Case pathInfoList(1)
                Case "GetRoles", "GetRoleGroups", "GetUsers"

                    ' Segments 2 to 6 are positional; a short path or an unparsable value throws
                    ' and ends in the catch block.
                    Dim ownerId As Integer = CInt(pathInfoList(2))
                    Dim admMode As Boolean = CBool(pathInfoList(3))
                    Dim includeGlobal As Boolean = CBool(pathInfoList(4))
                    Dim excludeItems As String = RecoverItemsList(pathInfoList(5))
                    Dim includeItems As String = RecoverItemsList(pathInfoList(6))
                    ' The "null" check runs after recovery, so a literal "null" segment and an
                    ' expired cache key both end up as empty.
                    If excludeItems = "null" Then excludeItems = String.Empty
                    If includeItems = "null" Then includeItems = String.Empty

                    ' The body must match requestObjectDropDown: its context carries the typed
                    ' Text and NumberOfItems, which every list method uses as the paging offset.
                    Dim reqObj As requestObjectDropDown = js.Deserialize(Of requestObjectDropDown)(request.InputStream)

                    Dim respObj As New responseDropDown

                    If pathInfoList(1) = "GetRoles" Then

                        respObj.d = GetRoles(reqObj.context, ownerId, admMode, includeGlobal, excludeItems, includeItems)
                    ElseIf pathInfoList(1) = "GetRoleGroups" Then

                        respObj.d = GetRoleGroups(reqObj.context, ownerId, admMode, includeGlobal, excludeItems)
                    Else
                        ' Users have no admin-mode variant, so admMode is ignored for this method.
                        respObj.d = GetUsers(reqObj.context, ownerId, includeGlobal, excludeItems)
                    End If

                    ms = js.Serialize(respObj)

                Case Else

                    Throw New Exception("Method not implemented ! - " & request.PathInfo)

            End Select

        Catch ex As Exception
            ' Every failure is logged through Events.Raise and swallowed; the response headers
            ' below are still written.
            Events.Raise(EventTypes.Error, "AccessControlHandler", ex.ToString(), EventCodes.Framework, Nothing)
        End Try

        If ms IsNot Nothing Then
            ms.Position = 0
            ms.CopyTo(response.OutputStream)
        End If

        ' A past expiry combined with NoCache stops browsers and proxies from reusing an earlier
        ' list for the same URL.
        response.Cache.SetExpires(Date.Now.AddMinutes(-1))
        response.Cache.SetCacheability(HttpCacheability.NoCache)
        response.Cache.SetValidUntilExpires(False)
        response.ContentType = "application/json"
        response.Charset = "utf-8"
        application.Response.StatusCode = 200
        application.CompleteRequest()
        ' Response.End raises a thread abort in ASP.NET; it sits outside the Try, so it is not
        ' logged as an error.
        response.End()

    End Sub

#Region " Classes "

    ''' <summary>
    ''' Body shape expected by ProcessRequest: a single "context" member wrapping the combo box
    ''' request.
    ''' </summary>
    Public Class requestObjectDropDown
        Public context As requestDropDown
    End Class

    Public Class requestDropDown
        ''' <summary>
        ''' Count of items the client already holds, used as the offset of the next page of ten.
        ''' </summary>
        Public NumberOfItems As Integer
        Public Text As String
    End Class

    ''' <summary>
    ''' The result travels under a member named "d", which the client reads.
    ''' </summary>
    Public Class responseDropDown
        Public d As RadComboBoxData
    End Class

    Public Class requestObjectAutoComplete
        Public context As requestAutoComplete
    End Class

    Public Class requestAutoComplete
        Public Text As String
    End Class

    Public Class responseAutoComplete
        Public d As AutoCompleteBoxData
    End Class

#End Region

#Region " GetRoles "

    Private Function GetRoles(requestInfo As requestDropDown, ownerId As Integer, admMode As Boolean, includeGlobal As Boolean, excludeItems As String, includeItems As String) As RadComboBoxData

        ' Every role query starts from enabled roles only; each further condition is ANDed onto
        ' this root.
        Dim defaultFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter(NameOf(IRole.Enabled), IListFilter.CompareType.Equal, True, True))

        If Not String.IsNullOrEmpty(requestInfo.Text) Then
            ' Wrapping the text in % on both sides makes this a substring match on the role name.
            defaultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(NameOf(IRole.Name), IListFilter.CompareType.Like, $"%{requestInfo.Text}%", True)))
        End If

        ' Owner 0 means no owner restriction. With includeGlobal and a specific owner, owner 5
        ' matches "5;-1", adding global roles; owner -1, or includeGlobal off, matches that single
        ' owner exactly.
        If Not ownerId = 0 Then
            If includeGlobal AndAlso Not ownerId = -1 Then
                defaultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter(NameOf(IRole.Owner), $"{ownerId};{-1}", ";", False)))
            Else
                defaultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(NameOf(IRole.Owner), IListFilter.CompareType.Equal, ownerId, True)))
            End If
        End If

        ' exclude items 
        If Not String.IsNullOrWhiteSpace(excludeItems) Then
            ' remove last semicolon
            If excludeItems.EndsWith(";") Then
                ' A trailing semicolon is removed so the semicolon split does not yield an empty
                ' id.
                excludeItems = excludeItems.Substring(0, excludeItems.Length - 1)
            End If
            defaultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter(NameOf(IRole.Id), excludeItems, ";", True)))
        End If

        'Preparing Include items
        Dim includeItemsList As New List(Of String)
        If Not String.IsNullOrWhiteSpace(includeItems) Then

            ' After decryption each entry is either "id|name" or a bare name; blank entries are
            ' removed next.
            includeItems = Encryption.DecQueryStr(includeItems)
            includeItemsList.AddRange(includeItems.Split(";"c))
            'Remove any blank item 
            includeItemsList = includeItemsList.Where(Function(i) Not String.IsNullOrWhiteSpace(i)).[Select](Function(i) i).ToList()

            'Update Number of Items 
            If requestInfo.NumberOfItems > 0 Then requestInfo.NumberOfItems = requestInfo.NumberOfItems - includeItemsList.Count
        End If

        Dim roles As List(Of IRole)
        Dim roleCount As Integer

        If admMode Then

            ' Admin mode passes 0 for both paging arguments, keeps only roles whose id passes
            ' CheckAccess, then pages in memory, so roleCount is the count after that check.
            roles = DrataViaAccessManagement.RoleManager.RoleManagement.ListRoles(Sort.CreateSortList(NameOf(IRole.Name), True), defaultFilter, 0, 0, Nothing).[Select](Function(r) r).Where(Function(r) CheckAccess(r.Id.ToString())).ToList()

            roleCount = roles.Count

            roles = roles.[Select](Function(r) r).Skip((requestInfo.NumberOfItems)).Take(10).ToList()

        Else
            ' Outside admin mode the manager returns ten roles from the offset and CountRoles
            ' counts with the same filter.
            roles = DrataViaAccessManagement.RoleManager.RoleManagement.ListRoles(Sort.CreateSortList(NameOf(IRole.Name), True), defaultFilter, 10, requestInfo.NumberOfItems, Nothing).ToList()

            roleCount = DrataViaAccessManagement.RoleManager.RoleManagement.CountRoles(defaultFilter)
        End If

        ' Included entries are prepended only on the first page, in their given order; a bare name
        ' gets Id 0 and Owner -1, so GetRoleText shows it without an owner suffix.
        If requestInfo.NumberOfItems = 0 Then
            Dim index As Integer = 0
            For Each itemToInclude As String In includeItemsList
                If itemToInclude.Contains("|") Then
                    roles.Insert(index, New Role() With {
                                    .Id = CInt(itemToInclude.Split("|"c)(0)),
                                    .Name = itemToInclude.Split("|"c)(1)
                                })
                Else
                    roles.Insert(index, New Role() With {
                                    .Id = 0,
                                    .Name = itemToInclude,
                                    .Owner = -1
                                    })
                End If

                index += 1
            Next
        End If

        Dim itemCount As Integer = 0

        Dim result As New RadComboBoxData With {
            .Items = roles.[Select](Function(r) New RadComboBoxItemData With {.Text = GetRoleText(r), .Value = CStr(r.Id)}).ToArray()
        }
        ' Example: with 25 roles and an offset of 10, 25 > 20, so more items remain and the
        ' message shows 20 of 25. With an offset of 20, 25 < 30, so the list ends at 25 of 25.
        If roleCount > requestInfo.NumberOfItems + 10 Then
            result.EndOfItems = False
            itemCount = requestInfo.NumberOfItems + 10
        Else
            result.EndOfItems = True
            itemCount = roleCount
        End If

        ' The glossary format receives the items shown so far and the total; roleCount does not
        ' include the prepended entries.
        result.Message = String.Format(_Glossary.GetText("itemmsg", Nothing), itemCount, roleCount)

        Return result
    End Function

    Private Function GetRoleText(roleInfo As IRole) As String
        ' Owner -1 marks a global role shown by name only; other roles show "Name [OwnerName]",
        ' falling back to the bare name when the owner is not found.
        If roleInfo.Owner = -1 Then
            Return roleInfo.Name
        Else
            Dim roleOwner As Owner = DrataViaAccessManagement.OwnerManager.GetOwner(roleInfo.Owner)
            If roleOwner IsNot Nothing Then
                Return $"{roleInfo.Name} [{roleOwner.Name}]"
            Else
                Return roleInfo.Name
            End If
        End If
    End Function

    Private Function CheckAccess(roleId As String) As Boolean
        ' The role id itself is passed as the role list, so admin mode lists only roles for which
        ' the current user passes IsInRoles.
        Return DrataViaAccessManagement.Security.IsInRoles(roleId.ToString())
    End Function
#End Region

#Region " GetRoleGroups"

    Private Function GetRoleGroups(requestInfo As requestDropDown, ownerId As Integer, admMode As Boolean, includeGlobal As Boolean, excludeItems As String) As RadComboBoxData

        ' Mirrors GetRoles, minus the include list: enabled groups only, then text, owner and
        ' exclusion conditions are ANDed on.
        Dim defaultFilter As FilterItem = Filter.CreateFilter(Expressions.CreateFilter(NameOf(IRoleGroup.Enabled), IListFilter.CompareType.Equal, True, True))

        If Not String.IsNullOrEmpty(requestInfo.Text) Then
            defaultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(NameOf(IRoleGroup.Name), IListFilter.CompareType.Like, $"%{requestInfo.Text}%", True)))
        End If

        If Not ownerId = 0 Then
            If includeGlobal AndAlso Not ownerId = -1 Then
                defaultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter(NameOf(IRoleGroup.Owner), $"{ownerId};{-1}", ";", False)))
            Else
                defaultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateFilter(NameOf(IRoleGroup.Owner), IListFilter.CompareType.Equal, ownerId, True)))
            End If
        End If

        ' exclude items 
        If Not String.IsNullOrWhiteSpace(excludeItems) Then
            ' remove last semicolon
            If excludeItems.EndsWith(";") Then
                excludeItems = excludeItems.Substring(0, excludeItems.Length - 1)
            End If
            defaultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter(NameOf(IRoleGroup.Id), excludeItems, ";", True)))
        End If

        Dim roleGroups As IEnumerable(Of IRoleGroup)
        Dim roleGroupCount As Integer

        If admMode Then
            ' Role groups are checked with a "p" prefix on the id; group 12 is checked as "p12".
            roleGroups = DrataViaAccessManagement.RoleManager.RoleGroupManagement.ListRoleGroups(Sort.CreateSortList(NameOf(IRoleGroup.Name), True), defaultFilter, 0, 0, Nothing).[Select](Function(r) r).Where(Function(r) CheckAccess($"p{r.Id}")).ToList()

            roleGroupCount = roleGroups.Count()

            ' Skip and Take run over the already filtered list, so paging and roleGroupCount agree
            ' on the same set.
            roleGroups = roleGroups.[Select](Function(r) r).Skip(requestInfo.NumberOfItems).Take(10)

        Else
            roleGroups = DrataViaAccessManagement.RoleManager.RoleGroupManagement.ListRoleGroups(Sort.CreateSortList(NameOf(IRoleGroup.Name), True), defaultFilter, 10, requestInfo.NumberOfItems, Nothing)

            roleGroupCount = DrataViaAccessManagement.RoleManager.RoleGroupManagement.CountRoleGroups(defaultFilter)
        End If

        Dim itemCount As Integer = 0

        Dim result As New RadComboBoxData With {
            .Items = roleGroups.[Select](Function(r) New RadComboBoxItemData With {.Text = GetRoleGroupText(r), .Value = CStr(r.Id)}).ToArray()
        }
        If roleGroupCount > requestInfo.NumberOfItems + 10 Then
            result.EndOfItems = False
            itemCount = requestInfo.NumberOfItems + 10
        Else
            result.EndOfItems = True
            itemCount = roleGroupCount
        End If

        result.Message = String.Format(_Glossary.GetText("itemmsg", Nothing), itemCount, roleGroupCount)

        Return result
    End Function

    Private Function GetRoleGroupText(roleInfo As IRoleGroup) As String
        If roleInfo.Owner = -1 Then
            Return roleInfo.Name
        Else
            Dim roleOwner As Owner = DrataViaAccessManagement.OwnerManager.GetOwner(roleInfo.Owner)
            If roleOwner IsNot Nothing Then
                Return $"{roleInfo.Name} [{roleOwner.Name}]"
            Else
                Return roleInfo.Name
            End If
        End If
    End Function


#End Region

#Region "GetUsers"

    Private Function GetUsers(requestInfo As requestDropDown, ownerId As Integer, includeGlobal As Boolean, excludeItems As String) As RadComboBoxData

        ' Users have no base condition, so the filter stays Nothing when there is no text, owner
        ' or exclusion; each later condition either becomes the root or is ANDed onto it.
        Dim defaultFilter As FilterItem = Nothing

        If Not String.IsNullOrEmpty(requestInfo.Text) Then
            defaultFilter = Filter.CreateFilter(Expressions.CreateFilter(NameOf(IUserInfo.FullName), IListFilter.CompareType.Like, $"%{requestInfo.Text}%", True))
        End If

        If Not ownerId = 0 Then
            Dim orderOwnerFilterItem As FilterItem

            If includeGlobal AndAlso Not ownerId = -1 Then
                orderOwnerFilterItem = Filter.CreateFilter(Expressions.CreateInFilter(NameOf(IUserInfo.Owner), $"{ownerId};{-1}", ";", False))
            Else
                orderOwnerFilterItem = Filter.CreateFilter(Expressions.CreateFilter(NameOf(IUserInfo.Owner), IListFilter.CompareType.Equal, ownerId, True))
            End If
            If defaultFilter Is Nothing Then
                defaultFilter = orderOwnerFilterItem
            Else
                defaultFilter.AndFilter.Add(orderOwnerFilterItem)
            End If
        End If

        ' exclude items 
        If Not String.IsNullOrWhiteSpace(excludeItems) Then
            ' remove last semicolon
            If excludeItems.EndsWith(";") Then
                excludeItems = excludeItems.Substring(0, excludeItems.Length - 1)
            End If
            If defaultFilter Is Nothing Then
                defaultFilter = Filter.CreateFilter(Expressions.CreateInFilter(NameOf(IUserInfo.Id), excludeItems, ";", True))
            Else
                defaultFilter.AndFilter.Add(Filter.CreateFilter(Expressions.CreateInFilter(NameOf(IUserInfo.Id), excludeItems, ";", True)))
            End If
        End If

        Dim users As IEnumerable(Of IUserInfo) = DrataViaAccessManagement.AdvancedManagement.UserInfoManager.ListUsers(DrataVia.DataMapper.Sort.CreateSortList(NameOf(IUserInfo.FullName), True), defaultFilter, 10, requestInfo.NumberOfItems, Nothing, True)

        ' Counted with the same filter as the page above, so the total and the end-of-items test
        ' refer to the same set.
        Dim userCount As Integer = DrataViaAccessManagement.AdvancedManagement.UserInfoManager.CountUsers(defaultFilter, True)

        Dim itemCount As Integer = 0

        Dim result As New RadComboBoxData With {
            .Items = users.[Select](Function(u) New RadComboBoxItemData With {.Text = u.FullName, .Value = CStr(u.Id)}).ToArray()
        }
        ' Same paging rule as GetRoles: more items remain while the total exceeds the offset plus
        ' ten.
        If userCount > requestInfo.NumberOfItems + 10 Then
            result.EndOfItems = False
            itemCount = requestInfo.NumberOfItems + 10
        Else
            result.EndOfItems = True
            itemCount = userCount
        End If

        result.Message = String.Format(_Glossary.GetText("itemmsg", Nothing), itemCount, userCount)

        Return result
    End Function

#End Region

End Class
