' Loads and saves the mobile app configuration as an XML string kept in one LorvavexConfig record,
' identified by the type constant and id 0. GetConfig fetches that record, and ReadConfig either
' builds a default menu when the stored text is blank or parses the XML into sort info, details
' info, theme parts and menu items. SetDefaultThemePart then makes sure the five default theme
' parts exist. Save turns the object back into XML through GetConfigData, whose element and
' attribute names must stay in step with the names ReadConfig looks up.
Imports DrataVia.WFWorkflow.Objects

Public Module MobileConfig
    Private Const ITEMTYPE As String = "ZURIMOBILECONFIG"

    Public Function GetConfig() As DrataVia.WFWorkflow.Objects.MobileConfig
        ' Id 0 and ITEMTYPE must match the values Save writes. When no record comes back, the
        ' null-conditional below gives Nothing, so the defaults are used.
        Dim data = LorvavexConfig.GetInfo(ITEMTYPE, 0)
        Dim config As New DrataVia.WFWorkflow.Objects.MobileConfig
        Dim configData = data?.ConfigData
        ReadConfig(config, configData)
        Return config
    End Function

    Public Sub Save(config As DrataVia.WFWorkflow.Objects.MobileConfig)
        ' A Nothing config is ignored and nothing is stored.
        If config Is Nothing Then Return
        Dim configRecord = New DrataVia.WFWorkflow.Objects.LorvavexConfig With { .ConfigId = 0, .ConfigType = ITEMTYPE, .ConfigData = GetConfigData(config)}
        LorvavexConfig.SaveInfo(configRecord)
    End Sub

    Private Sub ReadConfig(result As DrataVia.WFWorkflow.Objects.MobileConfig, config As String)
        ' Blank or whitespace-only text gives the three default links under one subtitle, and
        ' leaves InboxSortInfo and DetailsInfo unset.
        If String.IsNullOrWhiteSpace(config) Then
            result.Menus.Add(New DrataVia.WFWorkflow.Objects.MobileConfig.MenuDefinition() With {.Type = DrataVia.WFWorkflow.Objects.MobileConfig.MenuDefinitionType.Subtitle, .Name = "Processos" })

            result.Menus.Add(New DrataVia.WFWorkflow.Objects.MobileConfig.MenuDefinition() With {.Type = DrataVia.WFWorkflow.Objects.MobileConfig.MenuDefinitionType.Link, .Info = "inbox/", .Name = "Caixa de entrada" })
            result.Menus.Add(New DrataVia.WFWorkflow.Objects.MobileConfig.MenuDefinition() With {.Type = DrataVia.WFWorkflow.Objects.MobileConfig.MenuDefinitionType.Link, .Info = "mine/", .Name = "Meus itens" })
            result.Menus.Add(New DrataVia.WFWorkflow.Objects.MobileConfig.MenuDefinition() With {.Type = DrataVia.WFWorkflow.Objects.MobileConfig.MenuDefinitionType.Link, .Info = "following/", .Name = "Acompanhamento" })
        Else
            ' Malformed XML makes Parse throw. Descendants searches at any depth, so elements are
            ' found wherever they are nested. A missing attribute or an unknown menu type name
            ' makes the projection throw.
            Dim xconfig = XElement.Parse(config)
            Dim inboxsortinfo = xconfig.Descendants("InboxSortInfo").FirstOrDefault()
            If inboxsortinfo IsNot Nothing Then result.InboxSortInfo = inboxsortinfo.Value
            Dim detailsinfo = xconfig.Descendants("DetailsInfo").FirstOrDefault()
            If detailsinfo IsNot Nothing Then result.DetailsInfo = detailsinfo.Value
            For Each col In xconfig.Descendants("Color").Select(Function(c) New DrataVia.WFWorkflow.Objects.MobileConfig.MobileThemePartDefinition With {.Name = c.Attribute("name").Value, .Value = c.Attribute("color").Value})
                result.Theme.Add(col)
            Next
            For Each img In xconfig.Descendants("Image").Select(Function(c) New DrataVia.WFWorkflow.Objects.MobileConfig.MobileThemePartDefinition With {.Name = c.Attribute("name").Value, .Value = c.Attribute("image").Value})
                result.Theme.Add(img)
            Next
            For Each m In xconfig.Descendants("MenuItem").Select(Function(c) New DrataVia.WFWorkflow.Objects.MobileConfig.MenuDefinition With {.Name = c.Attribute("name").Value, .Info = c.Attribute("info").Value, .Type = DirectCast([Enum].Parse(GetType(DrataVia.WFWorkflow.Objects.MobileConfig.MenuDefinitionType), c.Attribute("type").Value), DrataVia.WFWorkflow.Objects.MobileConfig.MenuDefinitionType)})
                result.Menus.Add(m)
            Next
        End If
        ' This runs after both branches. Stored parts keep their values except Background and
        ' Text, which are always reset. For example, a stored Background of #000000 comes back as
        ' #F3F3F3.
        SetDefaultThemePart(result, "Theme", "#12364A", DrataVia.WFWorkflow.Objects.MobileConfig.MobileThemePartType.Color)
        SetDefaultThemePart(result, "Contrast", "#FFFFFF", DrataVia.WFWorkflow.Objects.MobileConfig.MobileThemePartType.Color)
        SetDefaultThemePart(result, "Background", "#F3F3F3", DrataVia.WFWorkflow.Objects.MobileConfig.MobileThemePartType.Color, True)
        SetDefaultThemePart(result, "Text", "#444444", DrataVia.WFWorkflow.Objects.MobileConfig.MobileThemePartType.Color, True)

        SetDefaultThemePart(result, "Logo", "/WFResources/Themes/Images/lorvavex-admin.png", DrataVia.WFWorkflow.Objects.MobileConfig.MobileThemePartType.Image)

    End Sub

    Private Sub SetDefaultThemePart(result As DrataVia.WFWorkflow.Objects.MobileConfig, name As String, value As String, t As DrataVia.WFWorkflow.Objects.MobileConfig.MobileThemePartType, Optional override As Boolean = False)
        ' Names match without regard to case, and only the first match is used, so later
        ' duplicates are left as they are.
        Dim part = result.Theme.Where(Function(p) name.Equals(p.Name, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault()
        If part Is Nothing Then
            part = New DrataVia.WFWorkflow.Objects.MobileConfig.MobileThemePartDefinition With {.Name = name, .Value = value, .Type = t}
            result.Theme.Add(part)
        End If
        ' The type is set even on an existing part, so a stored Color named Logo becomes an Image.
        If override Then part.Value = value
        part.Type = t
    End Sub

    Private Function GetConfigData(config As DrataVia.WFWorkflow.Objects.MobileConfig) As String
        ' Union of freshly built elements keeps every element, Colors first and then Images. Parts
        ' of any other type are not written. Null Info, InboxSortInfo and DetailsInfo become empty
        ' strings.
        Dim xconfig = <MobileConfig>
                          <InboxSortInfo><%= If(config.InboxSortInfo, String.Empty) %></InboxSortInfo>
                          <DetailsInfo><%= If(config.DetailsInfo, String.Empty) %></DetailsInfo>
                          <Theme><%= config.Theme.Where(Function(c) c.Type = DrataVia.WFWorkflow.Objects.MobileConfig.MobileThemePartType.Color).Select(Function(c) <Color name=<%= c.Name %> color=<%= c.Value %>/>).Union(config.Theme.Where(Function(c) c.Type = DrataVia.WFWorkflow.Objects.MobileConfig.MobileThemePartType.Image).Select(Function(c) <Image name=<%= c.Name %> image=<%= c.Value %>/>)) %></Theme>
                          <Menu><%= config.Menus.Select(Function(m) <MenuItem name=<%= m.Name %> type=<%= m.Type.ToString() %> info=<%= If(m.Info, String.Empty) %>/>) %></Menu>
                      </MobileConfig>.ToString()
        Return xconfig
    End Function

End Module
