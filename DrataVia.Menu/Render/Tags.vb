' Builds a menu's HTML as ul/li markup and caches it per menu, culture, options and user. On a
' cache miss, MenuTags calls RenderMenuTags. That method loads the filtered, translated items
' through LoadMenuInfo, and GetMenuTree and AddTreeChild turn the flat list, sorted by hierarchy,
' into a tree. RenderTags then recurses over that tree inside the wrapper elements. Hierarchy
' strings are made of three-character segments, so their length divided by three is the depth. The
' thread-static internalMenu flag, set by RenderMenuTags before the recursion starts, decides how
' RenderTags nests children.
Imports DrataVia.Monitoring
Imports DrataVia.Objects
Imports DrataVia.Objects.Constants
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports System.Web
Imports DrataVia.Library

Namespace Render
    Public Module Tags

        ''' <summary>
        ''' Per thread, so requests on other threads keep their own layout choice; it is read
        ''' throughout the RenderTags recursion.
        ''' </summary>
        <ThreadStatic> Private internalMenu As Boolean

        ''' <summary>
        ''' Convenience overload that always keeps the surrounding div.
        ''' </summary>
        Public Function MenuTags(ByVal menuAlias As String, ByVal rootDivName As String, Optional ByVal menuClasses As String = Nothing,
                                 Optional ByVal imagesPath As String = Nothing, Optional culture As String = Nothing,
                                 Optional ByVal disableLinks As Boolean = False) As String

            Return MenuTags(menuAlias, rootDivName, menuClasses, imagesPath, culture, disableLinks, False)

        End Function

        Public Function MenuTags(ByVal menuAlias As String, ByVal rootDivName As String, ByVal menuClasses As String,
                                 ByVal imagesPath As String, ByVal culture As String, ByVal disableLinks As Boolean, ByVal noSurroundingDiv As Boolean) As String

            Try
                Events.Raise(EventTypes.Info, "Menu.Render.MenuTags", "MenuScriptStarted", EventCodes.Framework)
                ' The key holds every argument that changes the markup. For example, alias "main",
                ' no culture under UI culture "en-US" and no classes, div name or images path
                ' give ".main.en-US.False.False..." and then the user part.
                Dim sbKey As New StringBuilder
                sbKey.AppendFormat("WFCache.{0}.MenuTags", GetType(Objects.Menu).FullName)
                sbKey.AppendFormat(".{0}.{1}.{2}.{3}.{4}.{5}.{6}", menuAlias,
                                                  If(culture, Thread.CurrentThread.CurrentUICulture.Name),
                                                  noSurroundingDiv,
                                                  disableLinks,
                                                  If(menuClasses, String.Empty),
                                                  If(rootDivName, String.Empty),
                                                  If(imagesPath, String.Empty))

                ' The user name is part of the key because items are filtered by the user's roles;
                ' all anonymous requests share one entry.
                If HttpContext.Current.User IsNot Nothing AndAlso HttpContext.Current.User.Identity IsNot Nothing AndAlso Not String.IsNullOrEmpty(HttpContext.Current.User.Identity.Name) Then
                    sbKey.AppendFormat(".{0}", HttpContext.Current.User.Identity.Name)
                Else
                    sbKey.AppendFormat(".ANONYMOUS", Thread.CurrentThread.CurrentUICulture.Name)
                End If

                ' A miss returns Nothing and triggers a fresh render; an exception during
                ' rendering jumps past the save, so failed renders are not cached.
                Dim cachedHTML As String = CType(CacheManagement.GetFromCache(sbKey.ToString), String)

                If (cachedHTML Is Nothing) Then
                    cachedHTML = RenderMenuTags(menuAlias, rootDivName, menuClasses, imagesPath, culture, disableLinks, noSurroundingDiv)

                    ' Caching is on unless the setting turns it off; the rendered HTML is returned
                    ' either way.
                    If (Settings.GetSetting(Of Boolean)("WFFramework.UseMenuRenderCache", True)) Then
                        CacheManagement.SaveToCache(sbKey.ToString, cachedHTML, CacheManagement.CacheType.DataCache)
                    End If

                End If
                Return cachedHTML
            Catch iex As IgnoreException
                Return String.Empty
            Catch wex As WarningException
                Events.Raise(EventTypes.Warning, "Menu.Render.MenuTags", wex.ToString, EventCodes.General)
                Return String.Empty
            Catch ex As Exception
                Events.Raise(EventTypes.Warning, "Menu.Render.MenuTags", ex.ToString, EventCodes.General)
                Return String.Empty
            Finally
                Events.Raise(EventTypes.Info, "Menu.Render.MenuTags", "MenuScriptEnded", EventCodes.Framework)
            End Try
        End Function

        Private Function RenderMenuTags(ByVal menuAlias As String, ByVal rootDivName As String, ByVal menuClasses As String,
                                        ByVal imagesPath As String, culture As String, ByVal disableLinks As Boolean, ByVal noSurroundingDiv As Boolean) As String

            ' The text "_internal" anywhere in the alias selects the card layout and is removed
            ' before loading, so "main_internal" loads menu "main".
            If menuAlias.Contains("_internal") Then
                menuAlias = menuAlias.Replace("_internal", "")
                internalMenu = True
            Else
                internalMenu = False
            End If

            Dim objMenu As New Objects.Menu
            ' objMenu and culture are ByRef in LoadMenuInfo: objMenu is replaced by the loaded
            ' configuration, and culture comes back as the culture LoadMenuInfo settled on, which
            ' RenderTags then uses for titles. The two True arguments filter forbidden items and
            ' translate names.
            LoadMenuInfo(menuAlias, objMenu, culture, True, True)
            Dim subItems As List(Of MenuTree) = GetMenuTree(objMenu.Items)
            ' Without a div name the wrapper id is the alias, with "_internal" already removed.
            If String.IsNullOrWhiteSpace(rootDivName) Then rootDivName = menuAlias

            Dim sbHTML As New StringBuilder("")

            If Not noSurroundingDiv Then
                sbHTML.AppendFormat("<div id=""{0}"">", HttpUtility.HtmlAttributeEncode(rootDivName))
                sbHTML.AppendLine()
            End If

            ' Both branches write the same list and differ only in the root ul's class; RenderTags
            ' checks internalMenu again for child nesting.
            If internalMenu Then
                sbHTML.AppendFormat("<ul id=""{0}_Menu"" class='wfmenu internal cards'>", HttpUtility.HtmlAttributeEncode(objMenu.MenuAlias))
                sbHTML.AppendLine()
                sbHTML.Append(RenderTags(subItems, menuClasses, culture, imagesPath, disableLinks, ""))
                sbHTML.AppendLine("</ul>")
            Else
                sbHTML.AppendFormat("<ul id=""{0}_Menu"" class='wfmenu'>", HttpUtility.HtmlAttributeEncode(objMenu.MenuAlias))
                sbHTML.AppendLine()
                sbHTML.Append(RenderTags(subItems, menuClasses, culture, imagesPath, disableLinks, ""))
                sbHTML.AppendLine("</ul>")
            End If

            If Not noSurroundingDiv Then
                sbHTML.AppendLine("</div>")
            End If

            Monitoring.Events.Raise(Monitoring.EventTypes.Info, "RenderMenuULLI", "MenuScriptEnded", Monitoring.EventCodes.Framework)
            Return sbHTML.ToString

        End Function

        ''' <summary>
        ''' Renders one sibling list and recurses into children. father is the parent's identifier
        ''' in the internal layout and empty otherwise, so only internal children carry a non-empty
        ''' data-father and a data-child attribute.
        ''' </summary>
        Private Function RenderTags(ByVal menuTreeInfo As List(Of MenuTree), ByVal itemClasses As String, culture As String, ByVal imagesPath As String, ByVal disableLinks As Boolean, ByVal father As String) As String

            Dim sbHTML As New StringBuilder
            Dim aClasses As New List(Of String)
            Dim iconHTML As String = String.Empty
            Dim level As Integer = 0

            ' itemClasses is a semicolon list with one class per depth, e.g. "top;sub" gives "top"
            ' at depth 1, "sub" at depth 2 and, as the last entry, "sub" again at depth 3.
            If Not String.IsNullOrWhiteSpace(itemClasses) Then
                aClasses.AddRange(itemClasses.Split(CChar(";")))
            End If

            For Each treeItem As MenuTree In menuTreeInfo

                iconHTML = String.Empty

                If treeItem.Icon IsNot Nothing Then
                    iconHTML = treeItem.Icon
                End If

                ' Depth from the hierarchy length, e.g. "001004" has 6 characters, so level 2, and
                ' the indent below is (2 - 1) * 20 = 20px.
                level = CInt(Int(treeItem.Hierarchy.Length / 3))
                ' The identifier is "level-index within its sibling list", for example "2-0",
                ' prefixed with the father's identifier and "_" when there is one. In
                ' the internal layout, children carry it as data-father.
                Dim identifier As String = String.Format("{0}{1}-{2}", If(String.IsNullOrEmpty(father), "", father & "_"), level, menuTreeInfo.IndexOf(treeItem))
                sbHTML.AppendFormat("<li data-identifier=""{0}"" data-father=""{1}"" style=""--margin-left:{2}""", identifier, father, String.Format("{0}px", (level - 1) * 20))
                If Not String.IsNullOrEmpty(father) Then sbHTML.AppendFormat(" data-child=""{0}""", "true")

                If Not String.IsNullOrWhiteSpace(treeItem.Name) Then
                    sbHTML.AppendFormat(" title=""{0}""", HttpUtility.HtmlAttributeEncode(GetMenuText(treeItem.Name, treeItem.NameKey, treeItem.Language, culture)))
                End If

                ' "noimage" marks items that have neither an Image nor an Icon.
                Dim hasicon As String = If((String.IsNullOrEmpty(treeItem.Image) And String.IsNullOrEmpty(iconHTML)), "noimage", "")

                ' An item's own CSSClass takes precedence over the per-depth classes from
                ' itemClasses.
                If Not String.IsNullOrWhiteSpace(treeItem.CSSClass) Then
                    sbHTML.AppendFormat(" class=""{0} {1}"">", HttpUtility.HtmlAttributeEncode(treeItem.CSSClass), hasicon)
                Else
                    If aClasses.Count = 0 Then
                        sbHTML.AppendFormat(" class=""{0}"">", hasicon)
                    ElseIf aClasses.Count > level - 1 Then
                        sbHTML.AppendFormat(" class=""{0} {1}"">", HttpUtility.HtmlAttributeEncode(aClasses(level - 1)), hasicon)
                    Else
                        sbHTML.AppendFormat(" class=""{0} {1}"">", HttpUtility.HtmlAttributeEncode(aClasses(aClasses.Count - 1)), hasicon)
                    End If
                End If

                ' Only leaves can render without a link: a leaf gets a plain div when links are
                ' disabled or it has no Url, while items with children always get an anchor.
                If treeItem.Children.Count = 0 Then
                    If disableLinks OrElse String.IsNullOrWhiteSpace(treeItem.Url) Then
                        sbHTML.AppendLine("<div>")

                        If Not String.IsNullOrEmpty(iconHTML) Then
                            sbHTML.AppendLine("<div>")
                            sbHTML.AppendLine(iconHTML)
                            sbHTML.AppendLine("</div>")
                        ElseIf Not String.IsNullOrEmpty(treeItem.Image) Then
                            If Not String.IsNullOrWhiteSpace(treeItem.Name) Then
                                sbHTML.AppendFormat("<img src=""{0}"" alt=""{1}"" />", HttpUtility.HtmlAttributeEncode(imagesPath & treeItem.Image), HttpUtility.HtmlAttributeEncode(treeItem.Name))
                            Else
                                sbHTML.AppendFormat("<img src=""{0}"" />", HttpUtility.HtmlAttributeEncode(imagesPath & treeItem.Image))
                            End If
                        End If

                        If Not String.IsNullOrWhiteSpace(treeItem.Name) Then
                            sbHTML.Append("<span class='title'>" + HttpUtility.HtmlEncode(GetMenuText(treeItem.Name,
                                             treeItem.NameKey, treeItem.Language, culture)) + "</span>")
                        End If
                        sbHTML.Append("<span class='access'>" + Globalization.Glossary.GetText("access", Nothing) + "<i data-feather='arrow-right'></i></span>")

                        sbHTML.AppendLine("</div>")
                        sbHTML.AppendLine("</li>")
                        Continue For
                    End If
                End If

                Dim url As String = treeItem.Url

                ' With tracking on, the item Id is added as a query value, e.g. "page.aspx?x=1"
                ' with Id 7 gives "page.aspx?x=1&NAVID=7", and "page.aspx" gives
                ' "page.aspx?NAVID=7".
                If Settings.GetSetting(Of Boolean)("WF.Framework.TrackVisitedMenu", False) Then
                    url = String.Format("{0}{1}NAVID={2}", url, If(url IsNot Nothing AndAlso url.Contains("?"), "&", "?"), treeItem.Id)
                End If

                sbHTML.AppendFormat("<a href=""{0}"" target=""{1}"">", HttpUtility.HtmlAttributeEncode(url), HttpUtility.HtmlAttributeEncode(treeItem.Target))

                ' Icon content takes precedence over Image. imagesPath is joined to the image name
                ' as plain text, so "/img/" and "home.png" give "/img/home.png".
                If Not String.IsNullOrEmpty(iconHTML) Then
                    sbHTML.AppendLine("<div>")
                    sbHTML.AppendLine(iconHTML)
                    sbHTML.AppendLine("</div>")
                ElseIf Not String.IsNullOrWhiteSpace(treeItem.Image) Then
                    If Not String.IsNullOrWhiteSpace(treeItem.Name) Then
                        sbHTML.AppendFormat("<img src=""{0}"" alt=""{1}"" />", HttpUtility.HtmlAttributeEncode(imagesPath & treeItem.Image), HttpUtility.HtmlAttributeEncode(treeItem.Name))
                    Else
                        sbHTML.AppendFormat("<img src=""{0}"" />", HttpUtility.HtmlAttributeEncode(imagesPath & treeItem.Image))
                    End If
                End If

                If Not String.IsNullOrWhiteSpace(treeItem.Name) Then
                    sbHTML.Append("<span class='title'>" + HttpUtility.HtmlEncode(GetMenuText(treeItem.Name,
                                        treeItem.NameKey, treeItem.Language, culture)) + "</span>")
                End If

                ' Parents show a chevron instead of the access label.
                If treeItem.Children.Count <> 0 Then
                    sbHTML.Append("<i data-feather='chevron-down'></i>")
                Else
                    sbHTML.Append("<span class='access'>" + Globalization.Glossary.GetText("access", Nothing) + "<i data-feather='arrow-right'></i></span>")
                End If

                sbHTML.Append("</a>")

                If treeItem.Children.Count = 0 Then
                    sbHTML.AppendLine("</li>")
                Else
                    sbHTML.AppendLine()
                    ' The internal layout closes the parent li first and writes the children as
                    ' flat sibling li elements tied to it by data-father; the standard layout
                    ' nests them in a ul inside the still-open li.
                    If internalMenu Then
                        sbHTML.AppendLine("</li>")
                        sbHTML.Append(RenderTags(treeItem.Children, itemClasses, culture, imagesPath, disableLinks, identifier))
                    Else
                        sbHTML.AppendLine("<ul>")
                        sbHTML.Append(RenderTags(treeItem.Children, itemClasses, culture, imagesPath, disableLinks, ""))
                        sbHTML.AppendLine("</ul></li>")
                    End If
                End If

            Next

            Return sbHTML.ToString

        End Function

        ''' <summary>
        ''' Relies on input sorted by hierarchy, as LoadMenuInfo leaves it, so each parent is in the
        ''' tree before its children arrive; three-character hierarchies are roots.
        ''' </summary>
        Private Function GetMenuTree(menuItems As IEnumerable(Of MenuItem)) As List(Of MenuTree)

            Dim treeInfo As New List(Of MenuTree)

            For Each sourceItem As MenuItem In menuItems
                Dim itemInfo As New MenuTree
                ' Each tree node is a new MenuTree filled from the source item by
                ' Library.Objects.Clone.
                Library.Objects.Clone(CObj(itemInfo), sourceItem)

                If sourceItem.Hierarchy.Length = 3 Then
                    treeInfo.Add(itemInfo)
                Else
                    AddTreeChild(treeInfo, itemInfo)
                End If
            Next

            Return treeInfo

        End Function

        ''' <summary>
        ''' Walks down the tree by hierarchy prefix. At the node exactly one segment shorter, the
        ''' item is appended as a child; otherwise the search repeats in that node's children. For
        ''' "001002003", root "001" matches, then its child "001002" takes it. An item whose parent
        ''' isn't found is left out of the tree.
        ''' </summary>
        Private Sub AddTreeChild(ByRef treeInfo As List(Of MenuTree), ByVal itemInfo As MenuTree)

            For Each Item As MenuTree In treeInfo

                If itemInfo.Hierarchy.StartsWith(Item.Hierarchy) Then

                    If Item.Hierarchy.Length = itemInfo.Hierarchy.Length - 3 Then
                        Dim childItems As List(Of MenuTree) = Item.Children
                        childItems.Add(itemInfo)
                        Item.Children = childItems
                    Else
                        With Item
                            Dim tmpItems As List(Of MenuTree) = .Children
                            AddTreeChild(tmpItems, itemInfo)
                            .Children = tmpItems
                        End With
                    End If

                    ' Siblings have distinct hierarchies of equal length, so at most one of them
                    ' can be a prefix.
                    Exit For

                End If
            Next

        End Sub

    End Module
End Namespace
