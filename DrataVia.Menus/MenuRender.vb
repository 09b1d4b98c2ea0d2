' Turns a configured menu, loaded by alias through Configuration.GetMenuConfigbyAlias, into one of
' four outputs: a client-side JavaScript menu definition, an ASP.NET siteMap XML document, flat
' lists of MenuItem copies, or nested UL/LI markup. Each public entry point first checks that the
' configuration was found, that the user's roles may read the menu (optional in ListAllItems) and
' that the menu has items, and it then settles the culture against the menu's language list. Items
' are placed by their Hierarchy string, three characters per level, so sorting by that string puts
' parents before their children, and its length gives the depth. The JavaScript path builds style
' strings once in GetMenuPatterns and CreatePatternScript, and RenderMenuItem then emits one line
' per item while sharing per-request state in HttpContext.Current.Items. GetMenuText supplies the
' displayed label to every path.
Imports System.Text
Imports DrataVia.ValueObjects
Imports System.Web


''' <summary>
''' Holds only Shared members and no fields, so each call works from the configuration it loads and
''' from the current HTTP request.
''' </summary>
Public Class MenuRender

    ''' <summary>
    ''' Render Javascript code for a Menu, intended to run on the cliente broser to render a menu
    ''' </summary>
    ''' <param name="MenuAlias">Logical name of the menu</param>
    ''' <param name="MenuStyleAlias">Logical name of the menu rendering style</param>
    ''' <param name="MenuName">Name of the menu to be rendered on the browser</param>
    ''' <param name="ImagePath">Path for the images to be applied to the menu</param>
    ''' <param name="Culture">Language of the command</param>
    ''' <param name="Disable">flag to disable the menu rendering</param>
    ''' <returns>String containing the script of the menu, into a div tag</returns>
    Public Shared Function RenderMenuScripts(ByVal MenuAlias As String, Optional ByVal MenuStyleAlias As String = "", Optional ByVal MenuName As String = "", Optional ByVal ImagePath As String = "", Optional ByVal Culture As String = "", Optional ByVal Disable As Boolean = False) As String
        ' Flow events bracket the render: Started here, then an Aborted event on each early exit,
        ' or Ended just before the script is returned.
        Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "MenuScripts", "MenuScriptStarted")
        ' An empty alias returns an empty string before any configuration lookup is tried.
        If String.IsNullOrEmpty(MenuAlias) Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "MenuScripts", "MenuScriptAborted")
            Return ""
        End If

        ' The optional style alias goes to the lookup along with the alias; the DefaultStyle of
        ' the returned Menu supplies the root, sub and selected patterns used below.
        Dim Menu As Menu = Configuration.GetMenuConfigbyAlias(MenuAlias, MenuStyleAlias, True)

        'se não achou configuração do menu, retorno vazio
        If Menu Is Nothing OrElse Menu.Id < 1 Then
            ' A missing configuration and an Id below 1 both count as not found; the caller gets
            ' an empty string, not an exception.
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "MenuScripts", "MenuScriptAborted")
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuScripts", "Menu Configuration not found")
            Return ""
        ElseIf Menu.Readers <> "" And Not Security.Credentials.IsInRoles(Menu.Readers) Then
            ' Reached when the menu lists reader roles and the user holds none of them; an empty
            ' Readers string leaves the menu open to everyone. The log names the user, or
            ' Anonymous when the request is not authenticated.
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "MenuScripts", "MenuScriptAborted - User not allowed")
            Dim User As String = "Anonymous"
            If HttpContext.Current.User.Identity.IsAuthenticated Then User = HttpContext.Current.User.Identity.Name
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuScripts", String.Format("User {0} cannot access menu {1}", User, MenuAlias))
            Return ""
        ElseIf Menu.Items.Count = 0 Then
            ' A menu with zero items renders nothing, and the error event records the alias.
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "MenuScripts", "MenuScriptAborted - User not allowed")
            Dim User As String = "Anonymous"
            If HttpContext.Current.User.Identity.IsAuthenticated Then User = HttpContext.Current.User.Identity.Name
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuScripts", String.Format("Menu {0} has no items", MenuAlias))
            Return ""

        Else
            'valida linguagem
            If Menu.Languages.Trim() <> "" And Culture <> "" Then
                ' The culture is kept only if its first two letters match the first two letters of
                ' an entry in the semicolon-separated Languages list. With Languages
                ' "pt-BR;en-US", "en-GB" is kept because "en" matches, while "es-ES" is cleared
                ' and then replaced below by Library.Settings.CurrentCulture.
                Dim Langs() As String = Menu.Languages.Split(";")
                Dim bLangFound As Boolean = False
                For i = 0 To UBound(Langs)
                    If Culture.Substring(0, 2) = Langs(i).Substring(0, 2) Then
                        bLangFound = True
                        Exit For
                    End If
                Next
                If Not bLangFound Then
                    Culture = ""
                End If
            End If

            'definindo a cultura
            If Culture = "" Then
                ' From here on, Culture is used only by GetMenuText, to decide whether a
                ' translation lookup is needed.
                Culture = Library.Settings.CurrentCulture
            End If

            ' The whole output is one DIV wrapping a single script element, and the closing tags
            ' are appended just before returning.
            Dim MenuScripts As New StringBuilder("<DIV>")
            Dim MenuScop As String = MenuAlias

            ' MenuScop names every generated JavaScript object: RS_ and SS_ prefixes for the two
            ' styles, an obj prefix for the root menu and an _F suffix for submenus.
            If MenuName <> "" Then MenuScop = MenuName

            MenuScripts.Append(vbCrLf)
            MenuScripts.Append("<script language=""JavaScript"">")
            MenuScripts.Append(vbCrLf)
            MenuScripts.Append(vbCrLf)

            'Define Style para o Root
            If Menu.DefaultStyle.RootPattern.Id > 0 Then
                ' The RS_ style object is written only for a configured root pattern (Id above 0);
                ' the root menuname block from GetMenuPatterns refers to it by that name.
                MenuScripts.Append(CreatePatternScript(Menu.DefaultStyle.RootPattern, "RS_" & MenuScop, ImagePath))
            End If

            'define Style para os sub itens
            If Menu.DefaultStyle.SubPattern.Id > 0 Then
                ' Likewise, the SS_ style is written only when a sub pattern exists, and submenu
                ' blocks built from the SubMenu pattern assign style=SS_ plus the same scope.
                MenuScripts.Append(CreatePatternScript(Menu.DefaultStyle.SubPattern, "SS_" & MenuScop, ImagePath))
            End If

            ' sSelectedMenu will receive the three-character top-level hierarchy of the selected
            ' item, so the whole branch is highlighted through its root entry.
            Dim sSelectedMenu As String = ""
            Dim nSelectedMenu As String = "0"
            ' nDepth is the current item's level, and nRootItems counts visible level-1 items; a
            ' result with none of them is thrown away at the end.
            Dim nDepth As Short = 0
            Dim nRootItems As Short = 0

            ' RenderMenuItem appends MenuAlias=Id to every link, so the next request carries the
            ' id of the item followed back under the menu's alias, and it is read here.
            If Not String.IsNullOrEmpty(HttpContext.Current.Request(MenuAlias)) Then nSelectedMenu = HttpContext.Current.Request(MenuAlias)

            ' ProcessAllowedItems collects the items that were hidden, so their descendants can be
            ' hidden too. MenuItems groups visible items by depth and, within each depth, orders
            ' them by hierarchy string.
            Dim ProcessAllowedItems As New ArrayList
            'cria estrutura de ordenação para render
            Dim MenuItems As New SortedList(Of Integer, SortedList(Of String, MenuItem))

            For Each Item As MenuItem In Menu.Items
                Dim bCancel As Boolean = False
                ' Hierarchy is trimmed in place on the configuration item, and its length divided
                ' by three gives the depth: "001" is 1, "001004" is 2, "001004002" is 3.
                Item.Hierarchy = Item.Hierarchy.Trim()
                nDepth = Int(Item.Hierarchy.Length / 3)

                ' LocalOnly items are shown only under Windows authentication; otherwise they are
                ' hidden together with everything under them.
                If Item.LocalOnly AndAlso Not Library.Settings.IsWindowsAuthentication Then
                    ProcessAllowedItems.Add(Item)
                    bCancel = True
                    'se não puder ver o item, não poderá ver os filhos
                ElseIf Not Security.Credentials.IsInRoles(Item.Readers()) Then
                    ' An item whose Readers roles the user lacks is hidden and recorded, so its
                    ' children are suppressed as well.
                    ProcessAllowedItems.Add(Item)
                    bCancel = True
                    'se pode ver o filho, precisa ver o pai
                    'checar se todos os niveis acima do item estão na lista de precessar se não pode processar, 
                ElseIf nDepth > 1 And ProcessAllowedItems.Count > 0 Then
                    ' For an item below level 1, a prefix match with any hidden item hides it too:
                    ' a hidden "002" hides "002001" and "002001003". This works only when
                    ' Menu.Items yields an ancestor before its descendants; the hidden item is
                    ' itself added so the rule carries further down.
                    For Each AllowedItem As MenuItem In ProcessAllowedItems
                        If Item.Hierarchy.Trim.StartsWith(AllowedItem.Hierarchy.Trim) Then
                            ProcessAllowedItems.Add(Item)
                            bCancel = True
                            Exit For
                        End If
                    Next
                End If

                If Not bCancel Then
                    ' Only visible level-1 items are counted, and this count decides whether
                    ' anything is returned.
                    If nDepth = 1 Then
                        nRootItems += 1
                    End If

                    ' The item id is compared with the request value; on a match, the first three
                    ' characters of the hierarchy mark the selected root, so id 42 at "002005"
                    ' selects root "002".
                    If Item.Id = nSelectedMenu Then
                        sSelectedMenu = Item.Hierarchy.Substring(0, 3)
                    End If
                    ' The inner SortedList orders all items of one depth by hierarchy, which puts
                    ' the children of one parent next to each other for RenderMenuItem's block
                    ' grouping.
                    If Not MenuItems.ContainsKey(nDepth) Then MenuItems.Add(nDepth, New SortedList(Of String, MenuItem))
                    If Not MenuItems.Item(nDepth).ContainsKey(Item.Hierarchy) Then
                        MenuItems.Item(nDepth).Add(Item.Hierarchy, Item)
                    Else
                        ' A second item with the same hierarchy is not rendered; the first one
                        ' stays and a warning names the second.
                        Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "Menu Render", "Duplicated Key on menu render : " & Item.Name & " [" & Item.Id & "] - " & Item.Hierarchy)
                    End If
                End If

            Next

            ' The pattern strings are built once per render and shared by every RenderMenuItem
            ' call.
            Dim MenuPatterns As Hashtable = GetMenuPatterns(MenuScop, ImagePath, Menu.DefaultStyle)
            ' These keys are reset before any item is rendered, under the names RenderMenuItem
            ' uses in HttpContext.Current.Items: the current item's parent, the parent whose block
            ' is open, and the parents that already have a submenu block.
            Library.Context.SetContextValue("WFMENUROOT", "")
            Library.Context.SetContextValue("WFMENUBREAK", "")
            Library.Context.SetContextValue("WFCHILDMENUS", New System.Collections.ArrayList)
            Dim Skill As Short
            Dim Length As Int32


            ' Levels are written deepest first. RenderMenuItem records a submenu's parent
            ' hierarchy when it opens that submenu's block, so when the parent level is written
            ' later, each parent finds itself in that list and emits its showmenu link. Skill is
            ' used directly as the depth key, from MenuItems.Count down to 1.
            For Skill = MenuItems.Count To 1 Step -1
                For Length = 0 To MenuItems(Skill).Count - 1
                    ' Keys(Length) walks the items of this depth in hierarchy order.
                    Dim OneItem As DrataVia.ValueObjects.MenuItem = MenuItems(Skill).Item(MenuItems(Skill).Keys(Length))

                    ' Selected is true only for the item whose hierarchy equals sSelectedMenu,
                    ' which has three characters and so can only be a root item.
                    MenuScripts.Append(RenderMenuItem(OneItem, OneItem.Hierarchy = sSelectedMenu, MenuPatterns, MenuScop, ImagePath, Disable, MenuAlias, Culture))
                Next
            Next

            'se já renderizou algum item, fecha a div do menu
            If MenuScripts.ToString.IndexOf("new menuname") > -1 Then
                ' Each RenderMenuItem call closes the previous block when it opens a new one, so
                ' the last open with-block still needs its brace; the text "new menuname" shows
                ' that at least one block was opened.
                MenuScripts.Append("}")
                MenuScripts.Append(vbCrLf)
            End If


            'projeta o tamanho do container global
            Select Case Menu.DefaultStyle.RootPattern.Orientation.ToLower
                Case "vertical"
                    Dim Height As Short = CShort(Menu.DefaultStyle.RootPattern.Height * nRootItems)
                Case Else
                    Dim height As Short = Menu.DefaultStyle.RootPattern.Height
            End Select


            ' montaMenus() is called only after every style, menu block and item is defined, and
            ' then the script and DIV are closed.
            MenuScripts.Append("montaMenus();</script></DIV>")
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "MenuScripts", "MenuScriptEnded")
            ' When no level-1 item passed the filters, the finished script is thrown away and an
            ' empty string is returned.
            If nRootItems < 1 Then Return "" Else Return MenuScripts.ToString

        End If

    End Function

    'Retorna Hashtable com os estilos da classe cf_style ccompatível com o menuname.js original
    Private Shared Function GetMenuPatterns(ByVal MenuName As String, ByVal ImagePath As String, ByVal MenuStyle As MenuStyle) As Hashtable
        ' Produces six entries. Root and SubMenu each open a menuname with-block and leave it
        ' open; RootItems, SubItems and SelectedItem are per-item attribute strings; RootOnClick
        ' holds the click flags. RenderMenuItem stitches them together.
        Dim Patterns As New Hashtable
        Dim sRoot As New StringBuilder("")
        sRoot.Append(vbCrLf)
        ' For MenuName "Main" the root block starts with(objMain=new menuname("Main")){
        ' style=RS_Main;, and its closing brace comes from RenderMenuItem or from the end of
        ' RenderMenuScripts.
        sRoot.Append("with(obj")
        sRoot.Append(MenuName)
        sRoot.Append("=new menuname(""")
        sRoot.Append(MenuName)
        sRoot.Append(""")){")
        sRoot.Append(vbCrLf)
        sRoot.Append(vbTab & vbTab)
        sRoot.Append("style=")
        sRoot.Append("RS_")
        sRoot.Append(MenuName)
        sRoot.Append(";")
        ' Top and Left use -1 as unset, while Width and Height below use 0, so a position of 0 is
        ' still written but a size of 0 is not.
        If MenuStyle.RootPattern.Top <> -1 Then
            sRoot.Append(vbCrLf)
            sRoot.Append(" top=")
            sRoot.Append(MenuStyle.RootPattern.Top)
            sRoot.Append(";")
        End If
        If MenuStyle.RootPattern.Left <> -1 Then
            sRoot.Append(vbCrLf)
            sRoot.Append(" left=")
            sRoot.Append(MenuStyle.RootPattern.Left)
            sRoot.Append(";")
        End If
        sRoot.Append(vbCrLf)
        ' alwaysvisible and relative positioning are written for every root block, unlike the
        ' optional settings around them.
        sRoot.Append(" alwaysvisible=1;")
        sRoot.Append(vbCrLf)
        sRoot.Append(" position=""relative"";")
        If MenuStyle.RootPattern.Orientation <> "" Then
            sRoot.Append(vbCrLf)
            sRoot.Append(" orientation=""")
            sRoot.Append(MenuStyle.RootPattern.Orientation)
            sRoot.Append(""";")
        End If
        If MenuStyle.RootPattern.Width <> 0 Then
            sRoot.Append(vbCrLf)
            sRoot.Append(" itemwidth=")
            sRoot.Append(MenuStyle.RootPattern.Width)
            sRoot.Append(";")
        End If
        If MenuStyle.RootPattern.Height <> 0 Then
            sRoot.Append(vbCrLf)
            sRoot.Append(" itemheight=")
            sRoot.Append(MenuStyle.RootPattern.Height)
            sRoot.Append(";")
        End If

        Patterns.Add("Root", sRoot.ToString)

        Dim sRootItems As New StringBuilder("")
        Dim sRootClick As New StringBuilder("")
        ' Background image names are prefixed with ImagePath as given: "img/" plus "bg.gif" gives
        ' "bgimage=img/bg.gif;".
        If MenuStyle.RootPattern.OfBgImage <> "" Then
            sRootItems.Append("bgimage=")
            sRootItems.Append(ImagePath)
            sRootItems.Append(MenuStyle.RootPattern.OfBgImage)
            sRootItems.Append(";")
        End If
        If MenuStyle.RootPattern.OnBgImage <> "" Then
            sRootItems.Append("overbgimage=")
            sRootItems.Append(ImagePath)
            sRootItems.Append(MenuStyle.RootPattern.OnBgImage)
            sRootItems.Append(";")
        End If


        ' RootOnClick stays empty unless the style opens on click; RenderMenuItem adds it only to
        ' root items without a link.
        If MenuStyle.OpenOnClick Then
            sRootClick.Append("openonclick=1;closeonclick=1;")

        End If
        Patterns.Add("RootItems", sRootItems.ToString)
        Patterns.Add("RootOnClick", sRootClick.ToString)

        Dim sSub As New StringBuilder("")
        Dim sSubItems As New StringBuilder("")
        ' A separate submenu pattern is built only when SubPattern is set (Id not -1) and differs
        ' from the root pattern; otherwise the Else branch reuses the root strings for submenus.
        If Not MenuStyle.SubPattern.Id = -1 And Not MenuStyle.SubPattern.Id = MenuStyle.RootPattern.Id Then
            sSub.Append(vbCrLf)
            ' NOMESUB is a placeholder that RenderMenuItem replaces with MenuName, "_F" and the
            ' parent hierarchy, for example "Main_F001" for the children of "001".
            sSub.Append("with(NOMESUB=new menuname(""NOMESUB""")
            sSub.Append(")){")
            sSub.Append(vbCrLf)
            sSub.Append(vbTab & vbTab)
            sSub.Append("style=")
            sSub.Append("SS_")
            sSub.Append(MenuName)
            sSub.Append(";")
            If MenuStyle.SubPattern.Top <> -1 Then
                sSub.Append(vbCrLf)
                sSub.Append(" top=")
                sSub.Append(MenuStyle.SubPattern.Top)
                sSub.Append(";")
            End If
            If MenuStyle.SubPattern.Left <> -1 Then
                sSub.Append(vbCrLf)
                sSub.Append(" left=")
                sSub.Append(MenuStyle.SubPattern.Left)
                sSub.Append(";")
            End If
            If MenuStyle.SubPattern.Orientation <> "" Then
                sSub.Append(vbCrLf)
                sSub.Append(" orientation=""")
                sSub.Append(MenuStyle.SubPattern.Orientation)
                sSub.Append(""";")
            End If
            If MenuStyle.SubPattern.Width <> 0 Then
                sSub.Append(vbCrLf)
                sSub.Append(" itemwidth=")
                sSub.Append(MenuStyle.SubPattern.Width)
                sSub.Append(";")
            End If
            If MenuStyle.SubPattern.Height <> 0 Then
                sSub.Append(vbCrLf)
                sSub.Append(" itemheight=")
                sSub.Append(MenuStyle.SubPattern.Height)
                sSub.Append(";")
            End If



            If MenuStyle.SubPattern.OfBgImage <> "" Then
                sSubItems.Append("bgimage=")
                sSubItems.Append(ImagePath)
                sSubItems.Append(MenuStyle.SubPattern.OfBgImage)
                sSubItems.Append(";")
            End If
            If MenuStyle.SubPattern.OnBgImage <> "" Then
                sSubItems.Append("overbgimage=")
                sSubItems.Append(ImagePath)
                sSubItems.Append(MenuStyle.SubPattern.OnBgImage)
                sSubItems.Append(";")
            End If

            ' Unlike the root block, the submenu block has no alwaysvisible or position settings.
            Patterns.Add("SubMenu", sSub.ToString)
            Patterns.Add("SubItems", sSubItems.ToString)

        Else
            Patterns.Add("SubMenu", Patterns("Root"))
            Patterns.Add("SubItems", Patterns("RootItems"))

        End If
        Dim sSelectedItem As New StringBuilder("")
        ' Selected-item attributes are built only for a distinct selection pattern; otherwise
        ' SelectedItem repeats RootItems, so a selected root looks like any other root item.
        If Not MenuStyle.SelPattern.Id = -1 And Not MenuStyle.SelPattern.Id = MenuStyle.RootPattern.Id Then
            If MenuStyle.SelPattern.Alignment <> "" Then
                sSelectedItem.Append("align=")
                sSelectedItem.Append(MenuStyle.SelPattern.Alignment)
                sSelectedItem.Append(";")
            End If

            If MenuStyle.SelPattern.FntName <> "" Then
                sSelectedItem.Append("fontfamily=")
                sSelectedItem.Append(MenuStyle.SelPattern.FntName)
                sSelectedItem.Append(";")
            End If

            If MenuStyle.SelPattern.FntSize <> "" Then
                sSelectedItem.Append("fontsize=")
                sSelectedItem.Append(MenuStyle.SelPattern.FntSize)
                sSelectedItem.Append(";")
            End If

            If MenuStyle.SelPattern.FntStyle <> "" Then
                sSelectedItem.Append("fontstyle=")
                sSelectedItem.Append(MenuStyle.SelPattern.FntStyle)
                sSelectedItem.Append(";")
            End If

            If MenuStyle.SelPattern.FntBold <> "" Then
                sSelectedItem.Append("fontweight=")
                sSelectedItem.Append(MenuStyle.SelPattern.FntBold)
                sSelectedItem.Append(";")
            End If


            If MenuStyle.SelPattern.OfBgColor <> "" Then
                sSelectedItem.Append("offbgcolor=")
                ' Background and font colours lose their "#", while border colours keep or gain
                ' one: "FF0000" becomes "offborder=1px solid #FF0000;", and "#FF0000", being seven
                ' characters long, is left as is.
                sSelectedItem.Append(MenuStyle.SelPattern.OfBgColor.Replace("#", ""))
                sSelectedItem.Append(";")
            End If
            If MenuStyle.SelPattern.OfBdColor <> "" Then
                ' The prefixed value is written back into the pattern's OfBdColor property before
                ' it is used.
                If MenuStyle.SelPattern.OfBdColor.Length = 6 Then MenuStyle.SelPattern.OfBdColor = "#" & MenuStyle.SelPattern.OfBdColor
                sSelectedItem.Append("offborder=1px solid ")
                sSelectedItem.Append(MenuStyle.SelPattern.OfBdColor)
                sSelectedItem.Append(";")
            End If
            If MenuStyle.SelPattern.OfFnColor <> "" Then
                sSelectedItem.Append("offcolor=")
                sSelectedItem.Append(MenuStyle.SelPattern.OfFnColor.Replace("#", ""))
                sSelectedItem.Append(";")
            End If
            If MenuStyle.SelPattern.OnBgColor <> "" Then
                sSelectedItem.Append("onbgcolor=")
                sSelectedItem.Append(MenuStyle.SelPattern.OnBgColor.Replace("#", ""))
                sSelectedItem.Append(";")
            End If
            If MenuStyle.SelPattern.OnBdColor <> "" Then
                If MenuStyle.SelPattern.OnBdColor.Length = 6 Then MenuStyle.SelPattern.OnBdColor = "#" & MenuStyle.SelPattern.OnBdColor
                sSelectedItem.Append("onborder=1px solid ")
                sSelectedItem.Append(MenuStyle.SelPattern.OnBdColor)
                sSelectedItem.Append(";")
            End If
            If MenuStyle.SelPattern.OnFnColor <> "" Then
                sSelectedItem.Append("oncolor=")
                sSelectedItem.Append(MenuStyle.SelPattern.OnFnColor.Replace("#", ""))
                sSelectedItem.Append(";")
            End If


            ' Padding is written only when non-zero, and the image paths get the same ImagePath
            ' prefix as the root and sub patterns.
            If MenuStyle.SelPattern.Padding <> 0 Then
                sSelectedItem.Append("padding=")
                sSelectedItem.Append(MenuStyle.SelPattern.Padding)
                sSelectedItem.Append(";")
            End If
            If MenuStyle.SelPattern.OfBgImage <> "" Then
                sSelectedItem.Append("bgimage=")
                sSelectedItem.Append(ImagePath)
                sSelectedItem.Append(MenuStyle.SelPattern.OfBgImage)
                sSelectedItem.Append(";")
            End If
            If MenuStyle.SelPattern.OnBgImage <> "" Then
                sSelectedItem.Append("overbgimage=")
                sSelectedItem.Append(ImagePath)
                sSelectedItem.Append(MenuStyle.SelPattern.OnBgImage)
                sSelectedItem.Append(";")
            End If
            Patterns.Add("SelectedItem", sSelectedItem.ToString)
        Else
            ' Assigning through the indexer adds the key, so SelectedItem is present whichever
            ' branch ran.
            Patterns("SelectedItem") = Patterns("RootItems")
        End If

        Return Patterns
    End Function


    ''' <summary>
    ''' Produces one adicionaItem("...") call for an item. When needed, it is preceded by the brace
    ''' closing the previous block and by the opening of a new root or submenu block. It has to be
    ''' called in RenderMenuScripts' order (deepest level first, siblings grouped by hierarchy),
    ''' because block grouping and showmenu links depend on the request-scoped values left by
    ''' earlier calls.
    ''' </summary>
    Private Shared Function RenderMenuItem(ByVal MenuItem As MenuItem, ByVal Selected As Boolean, ByVal MenuPatterns As Hashtable, _
                                           ByVal MenuName As String, ByVal ImagePath As String, _
                                           ByVal Disabled As Boolean, ByVal MenuAlias As String, ByVal Culture As String) As String


        Dim sItem As New StringBuilder("")
        Dim Raiz As Boolean = False
        ' alChildMenus lists the parent hierarchies whose submenu blocks have already been written
        ' in this render.
        Dim alChildMenus As ArrayList = HttpContext.Current.Items("WFCHILDMENUS")
        MenuItem.Hierarchy = MenuItem.Hierarchy.Trim

        ' Length / 3 is floating-point division, so only a hierarchy of exactly three characters
        ' counts as a root item.
        If MenuItem.Hierarchy.Length / 3 = 1 Then Raiz = True
        If Raiz Then
            HttpContext.Current.Items("WFMENUROOT") = "Raiz"
        Else
            ' For any other item, the parent is the hierarchy without its last three characters:
            ' "001002" gives "001".
            HttpContext.Current.Items("WFMENUROOT") = Left(MenuItem.Hierarchy, MenuItem.Hierarchy.Length - 3)
        End If


        ' A change of parent closes the previous block, unless this is the render's first block,
        ' and opens a new one; consecutive items with the same parent share one block.
        If HttpContext.Current.Items("WFMENUBREAK") <> HttpContext.Current.Items("WFMENUROOT") Then

            If HttpContext.Current.Items("WFMENUBREAK") <> "" Then
                sItem.Append("}")
                sItem.Append(vbCrLf)
            End If
            If Raiz Then
                sItem.Append(MenuPatterns("Root"))
            Else
                ' Children of "001" in menu "Main" land in a block named Main_F001, and "001" is
                ' recorded in alChildMenus so that the parent item, rendered later, points to it.
                sItem.Append(Replace(MenuPatterns("SubMenu"), "NOMESUB", MenuName & "_F" & HttpContext.Current.Items("WFMENUROOT"), 1, -1, vbBinaryCompare))
                alChildMenus.Add(HttpContext.Current.Items("WFMENUROOT"))
            End If
            ' WFMENUBREAK now records whose block is open, for the next call to compare against.
            HttpContext.Current.Items("WFMENUBREAK") = HttpContext.Current.Items("WFMENUROOT")
        End If

        sItem.Append(vbCrLf)
        sItem.Append("adicionaItem(""")

        ' The string inside adicionaItem is a semicolon-separated list of name=value pairs; a pair
        ' whose value is empty is left out entirely.
        If MenuItem.Image.Trim <> "" Then
            sItem.Append("image=")
            sItem.Append(ImagePath)
            sItem.Append(MenuItem.Image.Trim)
            sItem.Append(";")
        End If

        sItem.Append("text=")
        ' Spaces in the label become &nbsp;, which keeps a multi-word label from wrapping.
        sItem.Append(GetMenuText(MenuItem.Name, MenuItem.NameKey, MenuItem.Language, Culture).Replace(" ", "&nbsp;"))
        sItem.Append(";")

        If MenuItem.Statusbar.Trim <> "" Then
            sItem.Append("status=")
            sItem.Append(MenuItem.Statusbar)
            sItem.Append(";")
        End If
        ' Only a parent whose children were already rendered gets showmenu; for "001" in menu
        ' "Main" this appends showmenu=Main_F001;.
        If alChildMenus.Contains(MenuItem.Hierarchy) Then
            sItem.Append("showmenu=")
            sItem.Append(MenuName)
            sItem.Append("_F")
            sItem.Append(MenuItem.Hierarchy)
            sItem.Append(";")
        End If
        Dim HasURL As New StringBuilder("")


        ' With Disabled set, no url or target is written, so root items fall into the no-link case
        ' below and receive the click flags.
        If Not Disabled Then
            MenuItem.Url = MenuItem.Url.Trim
            If MenuItem.Url <> "" Then
                ' javascript: links are passed through untouched.
                If MenuItem.Url.ToLower.StartsWith("javascript") Then
                    HasURL.Append("url=")
                    HasURL.Append(MenuItem.Url)
                ElseIf Not (MenuItem.Url.StartsWith(".") Or MenuItem.Url.StartsWith("/") Or MenuItem.Url.StartsWith("http")) Then
                    'nao e absoluta
                    HasURL.Append("url=")
                    HasURL.Append(HttpContext.Current.Request.Url.Scheme)
                    HasURL.Append(Uri.SchemeDelimiter)
                    HasURL.Append(MenuItem.Url)
                ElseIf MenuItem.Url.StartsWith("/") Then
                    HasURL.Append("url=")
                    ' A root-relative link is prefixed with Library.Settings.AppPath, so
                    ' "/Orders.aspx" becomes AppPath followed by "/Orders.aspx".
                    HasURL.Append(Library.Settings.AppPath)
                    HasURL.Append(MenuItem.Url)

                Else
                    ' Links starting with "." or "http" are kept as written.
                    HasURL.Append("url=")
                    HasURL.Append(MenuItem.Url)
                End If
            End If

            If HasURL.ToString <> "" Then
                ' The navigation suffix is joined with "&" when the link already has a query and
                ' with "?" otherwise: "url=x.aspx?a=1" for id 7 in menu "Main" ends as
                ' "url=x.aspx?a=1&NAVID=7&Main=7;".
                If HasURL.ToString.IndexOf("?") > -1 Then
                    HasURL.Append("&")
                Else
                    HasURL.Append("?")
                End If
                HasURL.Append("NAVID=")
                HasURL.Append(MenuItem.Id)
                HasURL.Append("&")
                ' The MenuAlias=Id pair is what RenderMenuScripts reads back from the request to
                ' highlight the selected branch.
                HasURL.Append(MenuAlias)
                HasURL.Append("=")
                HasURL.Append(MenuItem.Id)
                HasURL.Append(";")
                ' Target defaults to _self, is written back to the item and is then emitted.
                If MenuItem.Target = "" Then MenuItem.Target = "_self"
                sItem.Append(HasURL)
                sItem.Append("target=")
                sItem.Append(MenuItem.Target)
                sItem.Append(";")
            End If
        End If
        If Raiz Then
            ' Only root items can use the SelectedItem pattern, and submenu items always use
            ' SubItems.
            If Selected Then
                sItem.Append(MenuPatterns("SelectedItem"))
                sItem.Append(""");")
            ElseIf HasURL.ToString <> "" Then
                sItem.Append(MenuPatterns("RootItems"))
                sItem.Append(""");")
            Else
                ' A root item without a link also receives RootOnClick, which is empty unless the
                ' style opens on click.
                sItem.Append(MenuPatterns("RootItems"))
                sItem.Append(MenuPatterns("RootOnClick"))
                sItem.Append(""");")

            End If
        Else
            sItem.Append(MenuPatterns("SubItems"))
            sItem.Append(""");")
        End If

        HttpContext.Current.Items("WFCHILDMENUS") = alChildMenus

        Return sItem.ToString

    End Function


    ''' <summary>
    ''' Writes one cf_style object as a closed with-block and emits only the pattern properties that
    ''' are set (non-empty strings, non-zero numbers). RenderMenuScripts names the result RS_ or SS_
    ''' plus the scope, which are the names GetMenuPatterns assigns to style=.
    ''' </summary>
    Private Shared Function CreatePatternScript(ByVal PatternName As MenuPattern, ByVal MenuName As String, ByVal ImagePath As String) As String
        Dim sItem As New StringBuilder(vbCrLf)

        sItem.Append("with(")
        sItem.Append(MenuName)
        sItem.Append("=new cf_style()){")

        ' String properties are written in double quotes and numeric ones bare, for example
        ' align="left"; borderwidth=1;.
        If PatternName.Alignment <> "" Then
            sItem.Append(" align=""")
            sItem.Append(PatternName.Alignment)
            sItem.Append(""";")
        End If

        If PatternName.BdColor <> "" Then
            sItem.Append(" bordercolor=""")
            sItem.Append(PatternName.BdColor)
            sItem.Append(""";")
        End If

        If PatternName.BdWidth <> 0 Then
            sItem.Append(" borderwidth=")
            sItem.Append(PatternName.BdWidth)
            sItem.Append(";")
        End If

        If PatternName.FntBold <> "" Then
            sItem.Append(" fontweight=""")
            sItem.Append(PatternName.FntBold)
            sItem.Append(""";")
        End If

        If PatternName.FntDecoration <> "" Then
            sItem.Append(" decoration=""")
            sItem.Append(PatternName.FntDecoration)
            sItem.Append(""";")
        End If

        If PatternName.FntName <> "" Then
            sItem.Append(" fontfamily=""")
            sItem.Append(PatternName.FntName)
            sItem.Append(""";")
        End If

        If PatternName.FntSize <> "" Then
            sItem.Append(" fontsize=""")
            sItem.Append(PatternName.FntSize)
            sItem.Append(""";")
        End If

        If PatternName.FntStyle <> "" Then
            sItem.Append(" fontstyle=""")
            sItem.Append(PatternName.FntStyle)
            sItem.Append(""";")
        End If

        If PatternName.OfBdColor <> "" Then
            ' As with the selected pattern, a six-character border colour gains "#", and the
            ' change is stored back on the pattern.
            If PatternName.OfBdColor.Length = 6 Then PatternName.OfBdColor = "#" & PatternName.OfBdColor
            sItem.Append(" offborder=""1px solid ")
            sItem.Append(PatternName.OfBdColor)
            sItem.Append(""";")
        End If

        If PatternName.OfBgColor <> "" Then
            sItem.Append(" offbgcolor=""")
            ' The "#" is stripped here, so "#336699" and "336699" both give offbgcolor="336699";.
            sItem.Append(PatternName.OfBgColor.Replace("#", ""))
            sItem.Append(""";")
        End If

        If PatternName.OfFnColor <> "" Then
            sItem.Append(" offcolor=""")
            sItem.Append(PatternName.OfFnColor.Replace("#", ""))
            sItem.Append(""";")
        End If

        If PatternName.OnBdColor <> "" Then
            If PatternName.OnBdColor.Length = 6 Then PatternName.OnBdColor = "#" & PatternName.OnBdColor
            sItem.Append(" onborder=""1px solid ")
            sItem.Append(PatternName.OnBdColor)
            sItem.Append(""";")
        End If

        If PatternName.OnBgColor <> "" Then
            sItem.Append(" onbgcolor=""")
            sItem.Append(PatternName.OnBgColor.Replace("#", ""))
            sItem.Append(""";")
        End If

        If PatternName.OnFnColor <> "" Then
            sItem.Append(" oncolor=""")
            sItem.Append(PatternName.OnFnColor.Replace("#", ""))
            sItem.Append(""";")
        End If

        If PatternName.Padding <> 0 Then
            sItem.Append(" padding=")
            sItem.Append(PatternName.Padding)
            sItem.Append(";")
        End If

        If PatternName.SeparatorColor <> "" Then
            sItem.Append(" separatorcolor=""")
            sItem.Append(PatternName.SeparatorColor.Replace("#", ""))
            sItem.Append(""";")
        End If

        If PatternName.SeparatorSize <> 0 Then
            sItem.Append(" separatorsize=")
            sItem.Append(PatternName.SeparatorSize)
            sItem.Append(";")
        End If

        If PatternName.SeparatorPadding <> 0 Then
            sItem.Append(" separatorpadding=")
            sItem.Append(PatternName.SeparatorPadding)
            sItem.Append(";")
        End If

        ' The submenu indicator image gets the ImagePath prefix, just like the background images.
        If PatternName.SubImage <> "" Then
            sItem.Append(" subimage=""")
            sItem.Append(ImagePath)
            sItem.Append(PatternName.SubImage)
            sItem.Append(""";")
        End If

        If PatternName.SubImagePadding <> 0 Then
            sItem.Append(" subimagepadding=")
            sItem.Append(PatternName.SubImagePadding)
            sItem.Append(";")
        End If

        If PatternName.SubImagePosition <> "" Then
            sItem.Append(" subimageposition=""")
            sItem.Append(PatternName.SubImagePosition)
            sItem.Append(""";")
        End If

        If PatternName.Transition <> "" Then
            ' A single Transition value feeds both overfilter and outfilter.
            sItem.Append(" overfilter=""")
            sItem.Append(PatternName.Transition)
            sItem.Append(""";")
            sItem.Append(" outfilter=""")
            sItem.Append(PatternName.Transition)
            sItem.Append(""";")
        End If
        ' Unlike the menuname blocks, the style block is closed here.
        sItem.Append("}")
        sItem.Append(vbCrLf)
        Return sItem.ToString

    End Function

    ''' <summary>
    ''' Render the XML of a Menu, intended for an ASP.net SiteMap data source
    ''' </summary>
    ''' <param name="MenuAlias">Logical name of the menu</param>
    ''' <param name="Culture">Language of the command</param>
    ''' <returns>String containing the XML of the menu for ASP.net SiteMap data source </returns>
    Public Shared Function RenderMenuXML(ByVal MenuAlias As String, Optional ByVal Culture As String = "", Optional ByVal AddRoles As Boolean = False) As String
        Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "RenderMenuXML", "MenuScriptStarted")

        Dim Menu As Menu = Configuration.GetMenuConfigbyAlias(MenuAlias, , True)

        'se não achou configuração do menu, retorno vazio
        If String.IsNullOrEmpty(MenuAlias) OrElse Menu.Id < 1 Then
            ' An empty alias or a configuration with Id below 1 ends with an empty string.
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "RenderMenuXML", "MenuScriptAborted")
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "RenderMenuXML", "Menu Configuration not found")
            Return ""
        ElseIf Menu.Readers <> "" And Not Security.Credentials.IsInRoles(Menu.Readers) Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "RenderMenuXML", "MenuScriptAborted - User not allowed")
            Dim User As String = "Anonymous"
            If HttpContext.Current.User.Identity.IsAuthenticated Then User = HttpContext.Current.User.Identity.Name
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "RenderMenuXML", String.Format("User {0} cannot access menu {1}", User, MenuAlias))
            Return ""
        ElseIf Menu.Items.Count = 0 Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "RenderMenuXML", "MenuScriptAborted - User not allowed")
            Dim User As String = "Anonymous"
            If HttpContext.Current.User.Identity.IsAuthenticated Then User = HttpContext.Current.User.Identity.Name
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "RenderMenuXML", String.Format("Menu {0} has no items", MenuAlias))
            Return ""
        Else
            'valida linguagem
            If Menu.Languages.Trim() <> "" And Culture <> "" Then
                ' Same two-letter language match as in RenderMenuScripts; a culture with no match
                ' falls back to Library.Settings.CurrentCulture.
                Dim Langs() As String = Menu.Languages.Split(";")
                Dim bLangFound As Boolean = False
                For i As Short = 0 To UBound(Langs)
                    If Culture.Substring(0, 2) = Langs(i).Substring(0, 2) Then
                        bLangFound = True
                        Exit For
                    End If
                Next
                If Not bLangFound Then
                    Culture = ""
                End If
            End If

            'definindo a cultura
            If Culture = "" Then
                Culture = Library.Settings.CurrentCulture
            End If


            ' seleciona itens já ordenados do menu
            Dim ProcessAllowedItems As New ArrayList
            Dim SortedItems As New SortedList(Of String, MenuItem)

            For Each Item As MenuItem In Menu.Items
                Dim bCancel As Boolean = False
                Item.Hierarchy = Item.Hierarchy.Trim()

                ' Filtering follows RenderMenuScripts, except that AddRoles skips the per-item
                ' role check. Items not hidden by the LocalOnly rule (or lying under such an item)
                ' then all go into the map, and each carries its Readers in a roles attribute
                ' instead.
                If Item.LocalOnly AndAlso Not Library.Settings.IsWindowsAuthentication Then
                    ProcessAllowedItems.Add(Item)
                    bCancel = True
                    'se não puder ver o item, não poderá ver os filhos
                ElseIf Not AddRoles AndAlso Not Security.Credentials.IsInRoles(Item.Readers()) Then
                    ProcessAllowedItems.Add(Item)
                    bCancel = True
                    'se pode ver o filho, precisa ver o pai
                    'checar se todos os niveis acima do item estão na lista de precessar se não pode processar, 
                ElseIf Int(Item.Hierarchy.Length / 3) > 1 And ProcessAllowedItems.Count > 0 Then
                    For Each AllowedItem As MenuItem In ProcessAllowedItems
                        If Item.Hierarchy.Trim.StartsWith(AllowedItem.Hierarchy.Trim) Then
                            ProcessAllowedItems.Add(Item)
                            bCancel = True
                            Exit For
                        End If
                    Next
                End If
                ' SortedItems orders by hierarchy string, so each parent comes right before its
                ' descendants, the depth-first order the nesting below relies on.
                If Not bCancel Then SortedItems.Add(Item.Hierarchy, Item)

            Next

            Dim sItem As New StringBuilder("")


            sItem.Append("<?xml version=""1.0"" encoding=""utf-8"" ?>")
            sItem.Append(vbCrLf)
            sItem.Append("<siteMap xmlns=""http://schemas.microsoft.com/AspNet/SiteMap-File-1.0"" >")
            sItem.Append(vbCrLf)
            ' last is the depth of the node still open, and current is the depth of the node about
            ' to open.
            Dim last As Short = 0
            Dim current As Short = 1

            For Each item As MenuItem In SortedItems.Values

                current = Int(item.Hierarchy.Length / 3)
                ' At the same depth, the previous sibling is closed; when shallower, nodes are
                ' closed from last down to current; when deeper, nothing is closed, so the new
                ' node nests inside the open one. Trace "001", "001001", "002": open depth 1, open
                ' depth 2 inside it, then at "002" close depths 2 and 1 and open "002".
                If last = current Then
                    sItem.Append(Library.Text.Tabs(last))
                    sItem.Append("</siteMapNode>")
                    sItem.Append(vbCrLf)
                ElseIf last > current Then
                    For i As Short = last To current Step -1
                        sItem.Append(Library.Text.Tabs(i))
                        sItem.Append("</siteMapNode>")
                        sItem.Append(vbCrLf)
                    Next
                End If
                ' Each tag is indented with Library.Text.Tabs for its depth, and title, url, roles
                ' and description are HTML-attribute-encoded before they go into the XML.
                sItem.Append(Library.Text.Tabs(current))
                sItem.Append("<siteMapNode title=""")
                sItem.Append(HttpUtility.HtmlAttributeEncode(GetMenuText(item.Name, item.NameKey, item.Language, Culture)))
                sItem.Append(""" url=""")
                sItem.Append(HttpUtility.HtmlAttributeEncode(item.Url))
                If AddRoles Then
                    sItem.Append(""" roles=""")
                    sItem.Append(HttpUtility.HtmlAttributeEncode(item.Readers))
                End If
                sItem.Append(""" ")
                sItem.Append(" description=""")
                sItem.Append(HttpUtility.HtmlAttributeEncode(item.Statusbar))
                sItem.Append(""">")
                last = current
            Next
            ' After the last item, every node still open is closed, from its depth up to level 1.
            For i As Short = last To 1 Step -1
                sItem.Append(Library.Text.Tabs(i))
                sItem.Append("</siteMapNode>")
                sItem.Append(vbCrLf)
            Next

            sItem.Append("</siteMap>")
            sItem.Append(vbCrLf)

            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "RenderMenuXML", "MenuScriptEnded")
            Return sItem.ToString
        End If

    End Function
    'converte o menu para objeto
    Public Shared Function GetMenuObjects(ByVal MenuAlias As String, Optional ByVal Culture As String = "", Optional ByVal AdminView As Boolean = False) As List(Of MenuItem)
        ' Returns the visible items sorted by hierarchy as new MenuItem copies with translated
        ' names; any failed check returns the empty list created here, not Nothing.
        Dim lst As New List(Of MenuItem)
        Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "GetMenuObjects", "MenuScriptStarted")
        Dim Menu As Menu
        ' AdminView passes False as the third lookup argument and, further down, skips all
        ' visibility filtering.
        If AdminView Then
            Menu = Configuration.GetMenuConfigbyAlias(MenuAlias, , False)
        Else
            Menu = Configuration.GetMenuConfigbyAlias(MenuAlias, , True)
        End If
        'se não achou configuração do menu, retorno vazio
        If String.IsNullOrEmpty(MenuAlias) OrElse Menu.Id < 1 Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "GetMenuObjects", "MenuScriptAborted")
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "GetMenuObjects", "Menu Configuration not found")
            Return lst
        ElseIf Menu.Readers <> "" And Not Security.Credentials.IsInRoles(Menu.Readers) Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "GetMenuObjects", "MenuScriptAborted - User not allowed")
            Dim User As String = "Anonymous"
            If HttpContext.Current.User.Identity.IsAuthenticated Then User = HttpContext.Current.User.Identity.Name
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "GetMenuObjects", String.Format("User {0} cannot access menu {1}", User, MenuAlias))
            Return lst
        ElseIf Menu.Items.Count = 0 Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "GetMenuObjects", "MenuScriptAborted - User not allowed")
            Dim User As String = "Anonymous"
            If HttpContext.Current.User.Identity.IsAuthenticated Then User = HttpContext.Current.User.Identity.Name
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "GetMenuObjects", String.Format("Menu {0} has no items", MenuAlias))
            Return lst

        Else
            'valida linguagem
            If Menu.Languages.Trim() <> "" And Culture <> "" Then
                Dim Langs() As String = Menu.Languages.Split(";")
                Dim bLangFound As Boolean = False
                For i As Short = 0 To UBound(Langs)
                    If Culture.Substring(0, 2) = Langs(i).Substring(0, 2) Then
                        bLangFound = True
                        Exit For
                    End If
                Next
                If Not bLangFound Then
                    Culture = ""
                End If
            End If

            'definindo a cultura
            If Culture = "" Then
                Culture = Library.Settings.CurrentCulture
            End If


            ' seleciona itens já ordenados do menu
            Dim ProcessAllowedItems As New ArrayList
            Dim SortedItems As New SortedList(Of String, MenuItem)

            For Each Item As MenuItem In Menu.Items
                Dim bCancel As Boolean = False
                Item.Hierarchy = Item.Hierarchy.Trim()
                ' In admin view no condition is checked, so bCancel stays False and
                ' ProcessAllowedItems stays empty.
                If AdminView Then
                    'na visão de administração todos os itens são listados
                Else
                    If Item.LocalOnly AndAlso Not Library.Settings.IsWindowsAuthentication Then
                        ProcessAllowedItems.Add(Item)
                        bCancel = True
                        'se não puder ver o item, não poderá ver os filhos
                    ElseIf Not Security.Credentials.IsInRoles(Item.Readers()) Then
                        ProcessAllowedItems.Add(Item)
                        bCancel = True
                        'se pode ver o filho, precisa ver o pai
                        'checar se todos os niveis acima do item estão na lista de precessar se não pode processar, 
                    ElseIf Int(Item.Hierarchy.Length / 3) > 1 And ProcessAllowedItems.Count > 0 Then
                        For Each AllowedItem As MenuItem In ProcessAllowedItems
                            If Item.Hierarchy.Trim.StartsWith(AllowedItem.Hierarchy.Trim) Then
                                ProcessAllowedItems.Add(Item)
                                bCancel = True
                                Exit For
                            End If
                        Next
                    End If
                End If
                If Not bCancel Then
                    'provavelmente há algum menu item com problema de eidição
                    If Not String.IsNullOrEmpty(Item.Hierarchy) Then
                        ' A repeated hierarchy is renumbered, not dropped: the last three digits
                        ' are parsed and incremented until a free key turns up, trying at most 50
                        ' values, so a taken "001002" becomes "001003". The new hierarchy is
                        ' written back through Configuration.Item.UpdateMenuItem; if all 50 values
                        ' are taken, the item is left out.
                        If SortedItems.ContainsKey(Item.Hierarchy) And Item.Hierarchy.Length > 1 Then
                            SyncLock SortedItems
                                Dim iItem As Integer = Integer.Parse(Right(Item.Hierarchy, 3))
                                For i As Integer = 1 To 50
                                    iItem = iItem + 1
                                    ' ToString("000") keeps the three-digit width, so the
                                    ' renumbered key sorts among its siblings.
                                    Item.Hierarchy = Left(Item.Hierarchy, Item.Hierarchy.Length - 3) & iItem.ToString("000")
                                    If Not SortedItems.ContainsKey(Item.Hierarchy) Then
                                        SortedItems.Add(Item.Hierarchy, Item)
                                        Configuration.Item.UpdateMenuItem(Item)
                                        Exit For
                                    End If
                                Next
                            End SyncLock

                        Else
                            SortedItems.Add(Item.Hierarchy, Item)

                        End If
                    Else
                        ' Items without a hierarchy are skipped, with a warning naming their id.
                        Monitoring.Events.Raise(Monitoring.EventTypes.Warning, "GetMenuObjects", "MenuHierarchy not set. ItemID = " & Item.Id)
                    End If

                End If

            Next


            For Each Item As MenuItem In SortedItems.Values


                ' Each result is a new MenuItem filled field by field, so replacing Name with the
                ' translated text leaves the configuration item's Name unchanged.
                Dim s As New MenuItem
                s.Hierarchy = Item.Hierarchy
                s.Id = Item.Id
                s.Image = Item.Image
                s.Language = Item.Language
                s.LocalOnly = Item.LocalOnly
                s.Name = Item.Name
                s.NameKey = Item.NameKey
                s.ParentMenu = Item.ParentMenu
                s.Readers = Item.Readers
                s.Statusbar = Item.Statusbar
                s.SystemMenu = Item.SystemMenu
                s.Target = Item.Target
                s.Url = Item.Url

                s.Name = GetMenuText(s.Name, s.NameKey, s.Language, Culture)

                lst.Add(s)
            Next


            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "GetMenuObjects", "MenuScriptEnded")
            Return lst
        End If

    End Function


    ''' <summary>
    ''' Lista todos os itens do menu strictore, considerando somente a cultura, sem classificar por perfil/ policies
    ''' </summary>
    ''' <remarks>
    ''' utilizar para visao de administracao ou casos onde o usuario tem que ver tudo, porq precisa
    ''' saber qual perfil tem que permitir no administrtativo, por ex
    ''' </remarks>
    Public Shared Function ListAllItems(ByVal MenuAlias As String, Optional ByVal Culture As String = "", Optional ByVal CheckCredentials As Boolean = True) As List(Of MenuItem)
        ' Returns every item in Menu.Items order, unsorted and unfiltered, as copies with
        ' translated names; CheckCredentials controls only the menu-level readers check.
        Dim lst As New List(Of MenuItem)
        Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "GetMenuObjects", "MenuScriptStarted")
        Dim Menu As Menu
        ' Third argument True, as in the non-admin path of GetMenuObjects.
        Menu = Configuration.GetMenuConfigbyAlias(MenuAlias, , True)
        'se não achou configuração do menu, retorno vazio
        If String.IsNullOrEmpty(MenuAlias) OrElse Menu.Id < 1 Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "GetMenuObjects", "MenuScriptAborted")
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "GetMenuObjects", "Menu Configuration not found")
            Return lst
        ElseIf CheckCredentials And Menu.Readers <> "" And Not Security.Credentials.IsInRoles(Menu.Readers) Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "GetMenuObjects", "MenuScriptAborted - User not allowed")
            Dim User As String = "Anonymous"
            If HttpContext.Current.User.Identity.IsAuthenticated Then User = HttpContext.Current.User.Identity.Name
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "GetMenuObjects", String.Format("User {0} cannot access menu {1}", User, MenuAlias))
            Return lst
        ElseIf Menu.Items.Count = 0 Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "GetMenuObjects", "MenuScriptAborted - User not allowed")
            Dim User As String = "Anonymous"
            If HttpContext.Current.User.Identity.IsAuthenticated Then User = HttpContext.Current.User.Identity.Name
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "GetMenuObjects", String.Format("Menu {0} has no items", MenuAlias))
            Return lst

        Else

            'valida linguagem
            If Menu.Languages.Trim() <> "" And Culture <> "" Then
                Dim Langs() As String = Menu.Languages.Split(";")
                Dim bLangFound As Boolean = False
                For i As Short = 0 To UBound(Langs)
                    If Culture.Substring(0, 2) = Langs(i).Substring(0, 2) Then
                        bLangFound = True
                        Exit For
                    End If
                Next
                If Not bLangFound Then
                    Culture = ""
                End If
            End If

            'definindo a cultura
            If Culture = "" Then
                Culture = Library.Settings.CurrentCulture
            End If

            ' No hierarchy trimming, LocalOnly rule or per-item role check is applied to the items
            ' here.
            For Each Item As MenuItem In Menu.Items
                Dim s As New MenuItem
                s.Hierarchy = Item.Hierarchy
                s.Id = Item.Id
                s.Image = Item.Image
                s.Language = Item.Language
                s.LocalOnly = Item.LocalOnly
                s.Name = Item.Name
                s.NameKey = Item.NameKey
                s.ParentMenu = Item.ParentMenu
                s.Readers = Item.Readers
                s.Statusbar = Item.Statusbar
                s.SystemMenu = Item.SystemMenu
                s.Target = Item.Target
                s.Url = Item.Url

                s.Name = GetMenuText(s.Name, s.NameKey, s.Language, Culture)

                lst.Add(s)
            Next

            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "GetMenuObjects", "MenuScriptEnded")
            Return lst
        End If

    End Function
    ''' <summary>
    ''' Render a Menu as nested UL/LI lists
    ''' </summary>
    ''' <param name="MenuAlias">Logical name of the menu</param>
    ''' <returns>String containing the UL/LI lists of the menu, into a div tag</returns>
    Public Shared Function RenderMenuULLI(ByVal MenuAlias As String, Optional ByVal CSSList As String = "", Optional ByVal Culture As String = "", Optional ByVal DivName As String = "", Optional ByVal ImagePath As String = "") As String
        Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "RenderMenuULLI", "MenuScriptStarted")
        Dim Menu As Menu = Configuration.GetMenuConfigbyAlias(MenuAlias, , True)

        ' DivName defaults to the alias and becomes the id of the wrapping div.
        If String.IsNullOrEmpty(DivName) Then DivName = MenuAlias
        'se não achou configuração do menu, retorno vazio
        If String.IsNullOrEmpty(MenuAlias) OrElse Menu.Id < 1 Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "RenderMenuULLI", "MenuScriptAborted")
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "RenderMenuULLI", "Menu Configuration not found")
            Return ""
        ElseIf Menu.Readers <> "" And Not Security.Credentials.IsInRoles(Menu.Readers) Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "RenderMenuULLI", "MenuScriptAborted - User not allowed")
            Dim User As String = "Anonymous"
            If HttpContext.Current.User.Identity.IsAuthenticated Then User = HttpContext.Current.User.Identity.Name
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "RenderMenuULLI", String.Format("User {0} cannot access menu {1}", User, MenuAlias))
            Return ""
        ElseIf Menu.Items.Count = 0 Then
            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "RenderMenuULLI", "MenuScriptAborted - User not allowed")
            Dim User As String = "Anonymous"
            If HttpContext.Current.User.Identity.IsAuthenticated Then User = HttpContext.Current.User.Identity.Name
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "RenderMenuULLI", String.Format("Menu {0} has no items", MenuAlias))
            Return ""
        Else


            'valida linguagem
            If Menu.Languages.Trim() <> "" And Culture <> "" Then
                ' Same culture check and fallback as in the other renderers.
                Dim Langs() As String = Menu.Languages.Split(";")
                Dim bLangFound As Boolean = False
                For i As Short = 0 To UBound(Langs)
                    If Culture.Substring(0, 2) = Langs(i).Substring(0, 2) Then
                        bLangFound = True
                        Exit For
                    End If
                Next
                If Not bLangFound Then
                    Culture = ""
                End If
            End If

            'definindo a cultura
            If Culture = "" Then
                Culture = Library.Settings.CurrentCulture
            End If

            ' seleciona itens já ordenados do menu
            Dim MenuTree As New List(Of MenuTree)
            ' SortedDictionary orders items by raw hierarchy, so a parent is already in the tree
            ' when AddTreeChild looks for it; two items with the same hierarchy make Add throw.
            Dim SortedItems As New SortedDictionary(Of String, MenuItem)
            Dim Item As MenuItem
            For Each Item In Menu.Items
                SortedItems.Add(Item.Hierarchy, Item)
            Next

            For Each i As String In SortedItems.Keys
                Dim NewMenuTree As New MenuTree
                Item = SortedItems(i)
                ' The node's Hierarchy is trimmed after Library.Object.CloneObject(NewMenuTree,
                ' Item), so the prefix matching in AddTreeChild compares values without padding.
                Library.Object.CloneObject(NewMenuTree, Item)
                NewMenuTree.Hierarchy = NewMenuTree.Hierarchy.Trim
                ' The length test uses the untrimmed key, so only a key of exactly three
                ' characters starts a top-level node; every other node goes to AddTreeChild.
                If i.Length = 3 Then
                    MenuTree.Add(NewMenuTree)
                Else
                    AddTreeChild(MenuTree, NewMenuTree)
                End If
            Next

            Dim sRender As New StringBuilder("<div id=""")
            sRender.Append(DivName)
            sRender.AppendLine(""">")
            ' The list id is the configured MenuAlias plus "_Menu", whatever DivName is.
            sRender.AppendFormat("<ul id=""{0}_Menu"">", Menu.MenuAlias)
            sRender.AppendLine()
            ' The tree holds every configured item; visibility is decided while RenderMenu walks
            ' it.
            sRender.Append(RenderMenu(MenuTree, CSSList, Culture, ImagePath))
            sRender.AppendLine("</ul>")
            sRender.AppendLine("</div>")

            Monitoring.Events.Raise(Monitoring.EventTypes.Flow, "RenderMenuULLI", "MenuScriptEnded")

            Return sRender.ToString

        End If



    End Function
    'renderiza o menu node recursivo
    Private Shared Function RenderMenu(ByVal MenuTreeItems As List(Of MenuTree), ByVal CSSList As String, ByVal Culture As String, ByVal ImagePath As String) As String
        ' Called once per tree level; a trailing ";" is removed so that "top;sub;" splits into two
        ' class names, not three.
        If String.IsNullOrEmpty(CSSList) Then CSSList = ""
        If CSSList.EndsWith(";") Then CSSList = CSSList.Substring(0, CSSList.Length - 1)
        Dim CssClasses() As String
        If CSSList <> "" Then CssClasses = CSSList.Split(";")

        Dim Depth As Integer = 0

        Dim sRender As New StringBuilder("")
        For Each MenuItem As MenuTree In MenuTreeItems
            ' An item hidden by the LocalOnly rule or by its roles is skipped with its whole
            ' subtree, because the recursion into Children happens only inside this branch.
            If Not MenuItem.LocalOnly OrElse Library.Settings.IsWindowsAuthentication Then
                If Security.Credentials.IsInRoles(MenuItem.Readers) Then
                    Depth = CInt(MenuItem.Hierarchy.Length / 3)
                    sRender.Append("<li")
                    ' Classes are chosen by depth: with "top;sub", depth 1 gets "top", depth 2
                    ' "sub", and depth 3 or deeper the last entry "sub"; an empty list writes no
                    ' class attribute.
                    If CssClasses Is Nothing Then
                        sRender.Append(">")
                    ElseIf UBound(CssClasses) >= (Depth - 1) Then
                        sRender.AppendFormat(" class=""{0}"">", CssClasses(Depth - 1))
                    Else
                        sRender.AppendFormat(" class=""{0}"">", CssClasses(UBound(CssClasses)))
                    End If

                    ' Four shapes are possible: image without link, text without link, linked
                    ' image and linked text. An image replaces the text, and the href is the Url
                    ' as stored, without the prefixing and NAVID suffix of the script renderer.
                    If String.IsNullOrEmpty(MenuItem.Url) Then
                        If Not String.IsNullOrEmpty(MenuItem.Image) Then
                            'racha, é um folder
                            sRender.AppendFormat("<img src=""{0}{1}"" />", ImagePath, MenuItem.Image)
                        Else
                            sRender.Append(GetMenuText(MenuItem.Name, MenuItem.NameKey, MenuItem.Language, Culture))
                        End If
                    Else
                        If Not String.IsNullOrEmpty(MenuItem.Image) Then
                            'imagem selecionável
                            sRender.AppendFormat("<a href=""{0}"" target=""{3}""><img src=""{1}{2}"" /></a>", MenuItem.Url, ImagePath, MenuItem.Image, MenuItem.Target)

                        Else
                            sRender.AppendFormat("<a href=""{0}"" target=""{2}"">{1}</a>", MenuItem.Url, GetMenuText(MenuItem.Name, MenuItem.NameKey, MenuItem.Language, Culture), MenuItem.Target)
                        End If
                    End If

                    ' A node with children gets a nested ul rendered by this same function, closed
                    ' together with its li.
                    If MenuItem.Children.Count = 0 Then
                        sRender.AppendLine("</li>")
                    Else
                        sRender.AppendLine()
                        sRender.AppendLine("<ul>")
                        sRender.Append(RenderMenu(MenuItem.Children, CSSList, Culture, ImagePath))
                        sRender.AppendLine("</ul></li>")
                    End If
                End If
            End If
        Next

        Return sRender.ToString

    End Function
    'adiciona um MenuTree em um ponto dos ramos de acordo com a hierarquia
    Private Shared Sub AddTreeChild(ByRef Tree As List(Of MenuTree), ByVal Item As MenuTree)
        ' Follows the first node whose hierarchy is a prefix of the item's. When that node is
        ' exactly one level up (three characters shorter), the item joins its Children; otherwise
        ' the search goes on inside them. "001002003" matches "001", recurses, then lands under
        ' "001002"; an item with no matching ancestor is attached nowhere.
        For Each Fork As MenuTree In Tree
            If Item.Hierarchy.StartsWith(Fork.Hierarchy) Then
                If Fork.Hierarchy.Length = Item.Hierarchy.Length - 3 Then
                    Dim cFork As List(Of MenuTree) = Fork.Children
                    cFork.Add(Item)
                    Fork.Children = cFork
                Else
                    AddTreeChild(Fork.Children, Item)
                End If
                Exit For
            End If
        Next
    End Sub



    ''' <summary>
    ''' Chooses between the stored name and a translation. An empty Culture returns the name
    ''' untouched. A missing NameKey or Language, or a culture sharing its first two letters with
    ''' Language (for example "pt-BR" against "pt-PT"), returns the trimmed name; only otherwise is
    ''' a lookup made.
    ''' </summary>
    Private Shared Function GetMenuText(ByVal MenuName As String, ByVal MenuNameKey As String, ByVal Language As String, ByVal Culture As String) As String
        Dim sRet As String

        If Culture = "" Then
            sRet = MenuName
        ElseIf MenuNameKey.Trim = "" Or Language = "" Then 'não há tradução
            sRet = MenuName.Trim
        ElseIf Culture.Substring(0, 2) = Language.Substring(0, 2) Then
            sRet = MenuName.Trim
        Else
            Dim sTranslation As String

            ' The lookup key is NameKey, but the culture passed is the current thread's UI culture
            ' name, not the Culture argument, which only decided that a lookup was needed.
            sTranslation = MenuTranslation.GetTranslation(MenuNameKey, Threading.Thread.CurrentThread.CurrentUICulture.Name)
            'se não há tradução, faço uma segunda tentativa
            If sTranslation = "" Then
                ' Globalization.Glossary is tried when MenuTranslation returns an empty string,
                ' and the stored name is the last resort, so the result is empty only when the
                ' name is.
                sTranslation = Globalization.Glossary.GetText(MenuNameKey, Threading.Thread.CurrentThread.CurrentUICulture.Name)
            End If

            If sTranslation = "" Then
                sTranslation = MenuName
            End If
            sRet = sTranslation
        End If

        Return sRet

    End Function


End Class
