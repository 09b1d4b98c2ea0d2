' Renders one content area of a portal page in one of three ways, chosen at init from the request.
' In edit mode it builds a docking zone whose ID ("DZ" plus this control's ID) is also the key
' under which the area's content configs and published content are stored. It fills that zone with
' one loader per configured item. Publish actions either write published records directly or, for
' Unpublish, save interactive items as files listed in a per-page index. Approval mode later reads
' that index back, sorts it, and publishes or only shows each item. Browse mode shows published
' items that pass date, index and reader-role filters.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.WebControls
Imports DrataVia.ValdaRex.Management

Namespace Content
Public Class Repository

    Inherits PlaceHolder

    ''' <summary>
    ''' Created only in edit mode and Nothing otherwise, so LoadControls can run only after OnInit
    ''' has built it.
    ''' </summary>
    Private DockZone As RadDockingZone

    ''' <summary>
    ''' Sets the edit zone width, and caps loader widths in a horizontal zone when it is in fixed
    ''' units.
    ''' </summary>
    Public Property Width As Unit

    ''' <summary>
    ''' When True the edit zone docks horizontally at the bottom; the value is also passed on to
    ''' dynamic loaders and containers in publish mode.
    ''' </summary>
    Public Property Horizontal As Boolean = False

    ''' <summary>
    ''' Page whose published content is shown; 0 means the current page, which LoadBrowseMode and
    ''' LoadPublishMode substitute on first use.
    ''' </summary>
    Public Property BasePage As Integer = 0

#Region " Protected Methods "

    Protected Overrides Sub OnInit(e As EventArgs)

        ' Edit mode takes precedence over the request action; the action only picks a rendering
        ' path outside edit mode.
        If Settings.Request.IsEditMode Then
            DockZone = New RadDockingZone
            DockZone.DockEnabled = True
            DockZone.BorderStyle = BorderStyle.Dotted
            DockZone.BorderWidth = 1
            ' The same "DZ" & ID string is the area key used by LoadPublishMode and
            ' LoadBrowseMode, so changing it separates the zone from its stored content.
            DockZone.ID = "DZ" & Me.ID
            DockZone.Width = _Width
            If _Horizontal Then DockZone.Type = RadDockingZoneTypeFlags.Horizontal_Bottom
            ' LoadControls reads DockZone.ID and IsHorizontal, so the ID and Type must be set
            ' before this call; the zone joins the page only after its loaders are added.
            LoadControls()
            Me.Controls.Add(DockZone)
        Else
            Select Case Settings.Request.Action
                ' GoOnline and Refresh also go through publish mode, but only Publish and
                ' Unpublish take the interactive-module path inside it.
                Case ValueObjects.RequestSettings.RequestAction.Publish, ValueObjects.RequestSettings.RequestAction.Unpublish,
                    ValueObjects.RequestSettings.RequestAction.GoOnline, ValueObjects.RequestSettings.RequestAction.Refresh
                    LoadPublishMode()
                Case ValueObjects.RequestSettings.RequestAction.Approve, ValueObjects.RequestSettings.RequestAction.Refuse
                    LoadApprovalMode()
                Case Else
                    LoadBrowseMode()
            End Select
        End If

        ' Base init runs after the child controls for the chosen mode have been added.
        MyBase.OnInit(e)

    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Builds one Loader per content config of the area inside DockZone and sizes it. Each loader
    ''' is labelled with the title (or the glossary "notitle" text), gets the module name as
    ''' tooltip, and has its start and end dates registered with the Manager. Any exception stops
    ''' the remaining items, raises a system error event naming the last item reached, and sets the
    ''' PUBLISHERROR request item.
    ''' </summary>
    Private Sub LoadControls()

        ' Holds the current item's label so both trace lines and the error event can name it.
        Dim ErrMsg As String = ""
        Dim ContentConfig As ValueObjects.ContentConfig
        Try
            Dim configs As List(Of ValueObjects.ContentConfig) = Management.Content.Config.List(Settings.Request.CurrentPage.Id, DockZone.ID)
            For Each ContentConfig In configs
                ' Falls back to "Module " plus the module id when the title is empty.
                ErrMsg = IIf(ContentConfig.Title = "", "Module " & ContentConfig.ContentInfo.ModuleId, ContentConfig.Title)
                Library.Trace.Write("ValdaRex", String.Format("Init {0} loading [{1}]", ErrMsg, ContentConfig.ContentId))
                Dim MyLoader As New Loader(ContentConfig)
                MyLoader.ID = "LOADER_" & ContentConfig.ContentId
                ' An "auto" height leaves the loader height unset; any other value goes through
                ' Tools.GetSize.
                If ContentConfig.Height.ToLower <> "auto" Then
                    MyLoader.Height = Tools.GetSize(ContentConfig.Height)
                Else
                    MyLoader.Height = Nothing
                End If
                ' Rewrites "auto" on the config object itself, so every later check sees "100%".
                If ContentConfig.Width.ToLower = "auto" Then ContentConfig.Width = "100%"
                ' Only horizontal zones keep the configured width; vertical zones always stretch
                ' items to 100%.
                If DockZone.IsHorizontal Then
                    MyLoader.Width = Tools.GetSize(ContentConfig.Width)
                    If ContentConfig.Width.EndsWith("%") Then
                        ' Percent widths are capped at 100%, so "150%" becomes 100%.
                        If MyLoader.Width.Value > 100 Then MyLoader.Width = Unit.Percentage(100)
                    Else
                        ' A fixed width is capped to the repository width only when that width is
                        ' not a percentage, so 500 against a 400 pixel repository becomes 400.
                        If Me.Width.ToString.IndexOf("%") = -1 Then
                            If MyLoader.Width.Value > Me.Width.Value Then MyLoader.Width = Me.Width
                        End If
                    End If
                Else
                    MyLoader.Width = Tools.GetSize("100%")
                End If
                Dim ModInfo As ValueObjects.PortalModule = Management.Modules.GetInfo(ContentConfig.ContentInfo.ModuleId)
                If ModInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(ModInfo.Name) Then
                    MyLoader.ToolTip = ModInfo.Name
                End If
                If ContentConfig.Title <> "" Then
                    MyLoader.Text = ContentConfig.Title
                Else
                    MyLoader.Text = Management.MngGlossary.GetText("notitle")
                End If
                ' Titles are shortened only for fixed widths, estimating 7 pixels per character
                ' plus a 100 pixel reserve. With width 200 and a 20 character title, 20*7+100 =
                ' 240 exceeds 200, so the title is cut to Int((200-100)/7) = 14 characters
                ' followed by "...". Widths of 100 or less, including the 100% set in vertical
                ' zones, skip this.
                If Not (ContentConfig.Width.EndsWith("%") Or ContentConfig.Width.ToLower = "auto") Then
                    Dim MinLimit As Short = 100
                    Dim CharWidth As Short = 7
                    If MyLoader.Width.Value > MinLimit Then
                        If MyLoader.Text.Length * CharWidth + MinLimit > MyLoader.Width.Value Then
                            MyLoader.Text = MyLoader.Text.Substring(0, Int((MyLoader.Width.Value - MinLimit) / CharWidth)) & "..."
                        End If
                    End If
                End If
                DockZone.Controls.Add(MyLoader)
                If ContentConfig.StartDate.HasValue Or ContentConfig.EndDate.HasValue Then
                    Dim myManager As Manager = Library.Objects.GetObjectFromType(GetType(Manager))
                    ' Without a Manager on the page the method returns here, so no further items
                    ' are loaded.
                    If myManager Is Nothing Then Exit Sub
                    ' The third argument marks the start date (False) or the end date (True); both
                    ' are keyed by the loader's client ID.
                    If ContentConfig.StartDate.HasValue Then myManager.AddDateListItem(ContentConfig.StartDate.Value.ToShortDateString & " " & ContentConfig.StartDate.Value.ToShortTimeString, MyLoader.ClientID, False)
                    If ContentConfig.EndDate.HasValue Then myManager.AddDateListItem(ContentConfig.EndDate.Value.ToShortDateString & " " & ContentConfig.EndDate.Value.ToShortTimeString, MyLoader.ClientID, True)
                End If
                Library.Trace.Write("ValdaRex", String.Format("End {0} loading [{1}]", ErrMsg, ContentConfig.ContentId))
            Next
        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.System_Error, String.Format("Error loading {0} [{1}]", ErrMsg, If(ContentConfig Is Nothing, "", CStr(ContentConfig.ContentId))), ex.ToString, Monitoring.EventCodes.UnkownUnhandled, ex)
            'Catch any error and continue.
            If HttpContext.Current.Items("PUBLISHERROR") Is Nothing Then
                HttpContext.Current.Items.Add("PUBLISHERROR", True)
            Else
                HttpContext.Current.Items("PUBLISHERROR") = True
            End If
        End Try

    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Shows the area's published items in stored order. It skips any item not yet started, already
    ''' ended, with an index that fails verification, or with readers the current user does not
    ''' match.
    ''' </summary>
    Public Sub LoadBrowseMode()

        If BasePage = 0 Then BasePage = Settings.Request.CurrentPage.Id
        Dim PubContent As List(Of ValueObjects.PublishedContent) = Management.Content.Published.List(BasePage, True, "DZ" & Me.ID)
        For i As Short = 0 To PubContent.Count - 1
            If PubContent(i).StartDate IsNot Nothing AndAlso PubContent(i).StartDate > Now Then Continue For
            ' EndDate is exclusive: an item ending exactly now is hidden, while one starting now
            ' is shown.
            If PubContent(i).EndDate IsNot Nothing AndAlso PubContent(i).EndDate <= Now Then Continue For
            If Not String.IsNullOrEmpty(PubContent(i).ContentIndex) AndAlso Not PortalCore.Content.VerifyIndex(PubContent(i).ContentIndex) Then Continue For
            If PubContent(i).Readers.Trim <> "" Then
                ' Values prefixed with "!@" are stored encrypted and decrypted before use; this
                ' happens only for items whose readers are not blank.
                If PubContent(i).Content.StartsWith("!@") Then PubContent(i).Content = Library.Encryption.Decrypt(PubContent(i).Content)
                If PubContent(i).Readers.StartsWith("!@") Then PubContent(i).Readers = Library.Encryption.Decrypt(PubContent(i).Readers)
                If Not PortalCore.Security.User.IsInRoles(PubContent(i).Readers, True, False) Then Continue For
            End If
            ' Stored dynamic loader tags start with "<WFC:" and carry no Register directive. The
            ' directive is prepended here so the WFC prefix resolves to this namespace during
            ' parsing.
            If PubContent(i).Content.StartsWith("<WFC:") Then
                Const reg As String = "<%@ Register Assembly=""DrataVia.ValdaRex.Controls"" Namespace=""DrataVia.ValdaRex.Controls.Content"" TagPrefix=""WFC"" %>"
                Dim ctlContainer As Object = Page.ParseControl(reg & PubContent(i).Content)
                ' Parsed IDs include the content id, so several items in one area get distinct
                ' IDs.
                ctlContainer.ID = "Parsed_" & PubContent(i).ContentId
                Me.Controls.Add(ctlContainer)
            Else
                AddContent(PubContent(i).Content, PubContent(i).ContentId)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Content that begins with its own Register directive is parsed into controls; anything else
    ''' is emitted as literal markup.
    ''' </summary>
    Private Sub AddContent(ContentString As String, ContentId As Integer)
        If ContentString.StartsWith("<%@ Register") Then
            Dim MyCTT As Object = Page.ParseControl(ContentString)
            MyCTT.ID = "ParsedCTT_" & ContentId
            Me.Controls.Add(MyCTT)
        Else
            Me.Controls.Add(New LiteralControl(ContentString))
        End If
    End Sub
#End Region

#Region " Browse & Approval Methods "

    ''' <summary>
    ''' Renders the area while a publish-type action runs, first clearing the area's cached
    ''' published list so later reads see the new state. Interactive modules under Publish or
    ''' Unpublish get a DynamicLoader tag, whose Configuration is the binary-serialized config, plus
    ''' a live module inside a PublishLoader. All other items go through Tools.LoadContainer.
    ''' </summary>
    Private Sub LoadPublishMode()

        If BasePage = 0 Then BasePage = Settings.Request.CurrentPage.Id
        Management.Content.Published.ClearCache(BasePage, "DZ" & Me.ID)
        Dim ConfigItems As List(Of ValueObjects.ContentConfig) = Management.Content.Config.List(Settings.Request.CurrentPage.Id, "DZ" & Me.ID)
        For Each ConfigItem As ValueObjects.ContentConfig In ConfigItems
            Dim LoadDynamic As Boolean = True
            If Settings.Request.Action = ValueObjects.RequestSettings.RequestAction.Publish Or
                    Settings.Request.Action = ValueObjects.RequestSettings.RequestAction.Unpublish Then
                'Must load user controls with AJAX wrappers
                If Management.Modules.GetInfo(ConfigItem.ContentInfo.ModuleId).Interactive Then
                    LoadDynamic = False
                    Dim reg As String = "<%@ Register Assembly=""DrataVia.ValdaRex.Controls"" Namespace=""DrataVia.ValdaRex.Controls.Content"" TagPrefix=""WFC"" %>"
                    Dim MyLoader As String = "<WFC:DynamicLoader id=""CONTENT_" & ConfigItem.ContentId & """ runat=""server"" " &
                                     "Configuration=""" & Library.Objects.ConvertObjectToString(ConfigItem, System.Configuration.SettingsSerializeAs.Binary) & """ " &
                                     "Horizontal=""" & Horizontal & """/>"
                    Me.Controls.Add(New LiteralControl(reg & MyLoader))
                    'Agrega control en tabla contenidos
                    Dim pubCntRecord As New ValueObjects.PublishedContent
                    With pubCntRecord
                        ' The record stores the bare tag, which LoadBrowseMode and
                        ' LoadApprovalMode later recognise by its "<WFC:" prefix.
                        .Content = MyLoader
                        .ContentArea = ConfigItem.ContentArea
                        .ContentId = ConfigItem.ContentId
                        .ContentInfo = ConfigItem.ContentInfo
                        .MetaValues = ConfigItem.MetaValues
                        .Order = ConfigItem.Order
                        .PageId = ConfigItem.ContentInfo.PageId
                        .ParentArea = ConfigItem.ParentArea
                        .Readers = ""
                        .ContentIndex = ""
                    End With
                    ' Publish writes the record and marks the content published at once; Unpublish
                    ' instead saves the record as a file for LoadApprovalMode.
                    If Settings.Request.Action = ValueObjects.RequestSettings.RequestAction.Publish Then
                        Management.Content.Published.Create(pubCntRecord)
                        ConfigItem.ContentInfo.Published = True
                        Management.Content.Update(ConfigItem.ContentInfo)
                    Else
                        Dim StringValue As String = Library.Objects.ConvertObjectToString(pubCntRecord, System.Configuration.SettingsSerializeAs.Binary)
                        Dim MapPath As String = Settings.AppSettings.Paths.PagesPhysical & "Publish\"
                        Library.Folders.Create(MapPath, Nothing)
                        ' The item file name encodes page id, order and content id: page 5, order
                        ' 3 and content 12 give "PAG_5OR_3CTT_12.APP". LoadApprovalMode parses the
                        ' order back out of this name.
                        Dim cFilePath As String = "PAG_" & Settings.Request.CurrentPage.Id & "OR_" & ConfigItem.Order & "CTT_" & ConfigItem.ContentId & ".APP"
                        ' Each item name is appended as a line to the area's index file. That file
                        ' name must match the one LoadApprovalMode builds from the page id and
                        ' this control's ID.
                        Library.Files.AppendtoFile(MapPath & "PAG_" & Settings.Request.CurrentPage.Id & "REP" & ID & ".APP", cFilePath & vbNewLine, Nothing)
                        Library.Files.WriteFile(MapPath & cFilePath, StringValue, Nothing, Nothing)
                    End If
                    Dim ModInfo As ValueObjects.PortalModule = Management.Modules.GetInfo(ConfigItem.ContentInfo.ModuleId)
                    Dim ModulePath As String = Settings.AppSettings.Paths.Modules & ModInfo.Component
                    Dim MyModule As Object = Page.LoadControl(ModulePath)
                    Dim MyWrapper = New PublishLoader
                    MyWrapper.ID = "PNL" & ConfigItem.ContentId
                    ' The module's ID is the content id, and MetaValues, when present, is a
                    ' binary-serialized Hashtable.
                    MyModule.id = ConfigItem.ContentId
                    If ConfigItem.MetaValues <> "" Then MyModule.MetaValues = Library.Objects.GetObjectFromString(GetType(Hashtable), System.Configuration.SettingsSerializeAs.Binary, ConfigItem.MetaValues)
                    MyWrapper.LoadDynModule(MyModule)
                    Me.Controls.Add(MyWrapper)
                End If
            End If
            If LoadDynamic Then Tools.LoadContainer(Me, ConfigItem, Horizontal)
        Next

    End Sub

    ''' <summary>
    ''' Reads back the items LoadPublishMode saved for this page and area and renders each in order.
    ''' Under Approve each record is also written as published content and its content marked
    ''' published; under Refuse items are only rendered.
    ''' </summary>
    Private Sub LoadApprovalMode()

        Dim PublishPath As String = Settings.AppSettings.Paths.PagesPhysical & "Publish\"
        Dim MasterPath As String = "PAG_" & Settings.Request.CurrentPage.Id & "REP" & Me.ID & ".APP"
        Dim FilePath As String = PublishPath & MasterPath
        Dim MasterIndex As String = Library.Files.ReadFile(FilePath, Nothing, Nothing)

        Dim FileList As New SortedDictionary(Of Tuple(Of Short, String), String)
        ' Lines were written with vbNewLine, so splitting on carriage return leaves a leading line
        ' feed on later entries, which Trim removes.
        For Each ModuleFile As String In MasterIndex.Split(Chr(13))
            If ModuleFile.Trim = "" Then Continue For
            ' The text between "OR_" and "CTT_" must be a number. Entries are sorted by order, then
            ' by name; a repeated entry is read once.
            Dim FileOrder As Short = ModuleFile.Substring(ModuleFile.IndexOf("OR_") + 3, ModuleFile.IndexOf("CTT_") - ModuleFile.IndexOf("OR_") - 3)
            ' For "PAG_5OR_3CTT_12.APP", "OR_" is at 5 and "CTT_" at 9, so the order text starts
            ' at 8 with length 9-5-3 = 1, giving 3. The key pairs that order with the trimmed
            ' name, while the untrimmed line is kept as the value.
            FileList(Tuple.Create(FileOrder, ModuleFile.Trim)) = ModuleFile
        Next

        ' FileList values are read in ascending order of their keys.
        For Each ModuleFileName As String In FileList.Values
            Dim PathValue As String = PublishPath & ModuleFileName.Trim
            Dim StringValue As String = Library.Files.ReadFile(PathValue, Nothing, Nothing)
            Dim pubCntRecord As New ValueObjects.PublishedContent
            ' Each file holds a binary-serialized PublishedContent, in the same form
            ' LoadPublishMode wrote it.
            pubCntRecord = Library.Objects.GetObjectFromString(pubCntRecord.GetType, System.Configuration.SettingsSerializeAs.Binary, StringValue)
            If Settings.Request.Action = ValueObjects.RequestSettings.RequestAction.Approve Then
                Management.Content.Published.Create(pubCntRecord)
                pubCntRecord.ContentInfo.Published = True
                Management.Content.Update(pubCntRecord.ContentInfo)
            End If
            ' As in LoadBrowseMode, "<WFC:" tags need the Register directive prepended before they
            ' can be parsed.
            If pubCntRecord.Content.StartsWith("<WFC:") Then
                Const reg As String = "<%@ Register Assembly=""DrataVia.ValdaRex.Controls"" Namespace=""DrataVia.ValdaRex.Controls.Content"" TagPrefix=""WFC"" %>"
                Dim ctlContainer As Object = Page.ParseControl(reg & pubCntRecord.Content)
                ctlContainer.ID = "Parsed_" & pubCntRecord.ContentId
                Me.Controls.Add(ctlContainer)
            Else
                Me.Controls.Add(New LiteralControl(pubCntRecord.Content))
            End If
        Next

    End Sub

#End Region

End Class
End Namespace
