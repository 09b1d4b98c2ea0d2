Imports System.Text.RegularExpressions
Imports System.Web
Imports Newtonsoft.Json
Imports Xunit
Imports Enc = DrataVia.Library.Encryption
Imports Modules = DrataVia.ValdaRex.BaseModules.Management
Imports ModuleValues = DrataVia.ValdaRex.BaseModules.ValueObjects
Imports PortalMng = DrataVia.ValdaRex.Management
Imports PortalValues = DrataVia.ValdaRex.ValueObjects
Imports RequestAction = DrataVia.ValdaRex.ValueObjects.RequestSettings.RequestAction

Namespace Portal

    ''' <summary>
    ''' The content modules' configure pages (DrataVia.ValdaRex.BaseModules.UI), tried through their markup as the page editor opens them: a
    ''' user who edits a page of the site's Home area inserts the module through the editor's tool bar, opens the
    ''' configure page at the address and with the parameters that the content's frame gives its configure button
    ''' (DrataVia.ValdaRex.Controls' Loader), saves, and the editor then shows the module as configured. Each test begins behind the
    ''' licence of the module it tries.
    ''' </summary>
    Public Class ModuleConfigPagesTests
        Inherits UsersTest

        ''' <summary>The script with which a configure page closes and reloads the page editor (EditorManager.CloseRefresh).</summary>
        Friend Const CloseRefresh As String = "w.location.href = w.location.href;"

        ''' <summary>A content's frame in the page editor: its content id, its configure page and the parameters it opens it with.</summary>
        Friend Class Frame
            Public ContentId As Integer
            Public ConfigPage As String
            Public Query As String
        End Class

        ''' <summary>A new page of the site's Home area whose one editor is a new user of the site; that user's browser.</summary>
        Friend Shared Function NewEditor(ByRef page As PortalValues.PortalPage, Optional ByRef login As String = Nothing) As Browser
            login = NewLogin("ed")
            Dim userId As Integer = CInt(CreateUser(login, "Secret#123").ProviderUserKey)
            NewRequest()
            page = New PortalValues.PortalPage With {.Alias = NewLogin("cfg"), .Title = "Config", .Area = PortalMng.Area.GetInfo(1), .Readers = "", .Editors = "u" & userId & ";", .Keywords = "", .MetaTags = "", .Published = True}
            PortalMng.PortalPage.Create(page)
            Return New Browser(login)
        End Function

        ''' <summary>The page as the given action shows it (the page editor, the publication).</summary>
        Friend Shared Function OpenPage(b As Browser, page As PortalValues.PortalPage, Optional action As RequestAction = RequestAction.DisplayPageEditor) As Browser
            Return b.Open("site/Home/home.ashx", "PAGEID=" & HttpUtility.UrlEncode(Enc.EncNumber(page.Id)) & "&ACTION=" & HttpUtility.UrlEncode(Enc.EncNumber(action)))
        End Function

        ''' <summary>Inserts the module (by its name in the tool bar's list) in the page's main zone through the page editor; the new content's frame.</summary>
        Friend Shared Function Insert(b As Browser, page As PortalValues.PortalPage, moduleName As String, title As String) As Frame
            OpenPage(b, page)
            Dim moduleId As String = Regex.Match(b.Html, "<option value=""(\d+)"">" & Regex.Escape(moduleName) & "<").Groups(1).Value
            b.Set("lstmodules", moduleId).Set("lstareas", "DZMain").Set("txttitle", title).Click("btninsert")
            Dim loader = Regex.Matches(b.Html, "id=""LOADER_(\d+)"" URLParam=""([^""]*)""").Cast(Of Match)().OrderBy(Function(m) CInt(m.Groups(1).Value)).Last()
            Dim contentId As String = loader.Groups(1).Value
            ' the frame's first command is its configure button
            Dim command As Match = Regex.Match(b.Html, "OpenModal\(document\.getElementById\(&#39;LOADER_" & contentId & "&#39;\),\{Name:&#39;([^&]*)&#39;\}\)")
            Return New Frame With {.ContentId = CInt(contentId), .ConfigPage = command.Groups(1).Value, .Query = HttpUtility.HtmlDecode(loader.Groups(2).Value)}
        End Function

        ''' <summary>The content's configure page, opened as its frame's configure button opens it.</summary>
        Friend Shared Function Configure(b As Browser, frame As Frame) As Browser
            Return b.Open(frame.ConfigPage.TrimStart("/"c), frame.Query)
        End Function

        <Fact>
        Public Sub HtmlViewConfigSavesTheHtmlThatTheModuleShows()
            Using Licence.Grant("B05473C3-6DE0-4d81-9E81-F4E90E947E26")
                Dim page As PortalValues.PortalPage = Nothing
                Dim b = NewEditor(page)
                Dim frame = Insert(b, page, "htmlview", "Hours")
                Assert.Equal("/WFContent/Modules/HTMLView/HTMLViewNew.aspx", frame.ConfigPage)

                ' the editor posts its HTML encoded, as its script keeps it
                Configure(b, frame).Set("edtContent", Uri.EscapeDataString("<p class=""hours"">Open from 9 to 17</p>")).Click("btnok")
                Assert.Contains(CloseRefresh, b.Html)
                Assert.Contains("<p class=""hours"">Open from 9 to 17</p>", OpenPage(b, page).Html)
                ' and the page opens again with the block's HTML
                Assert.Contains("Open from 9 to 17", Configure(b, frame).Html)
            End Using
        End Sub

        ''' <summary>
        ''' ModuleConfig.aspx, the frame's edit button: the content's start and end, a date and a time "HH:MM" each. An hour
        ''' past the day is refused with its message; the page shows a saved time as the site's culture writes it (en-US:
        ''' "8:00 AM"), which it saves again as it is.
        ''' </summary>
        <Fact>
        Public Sub ModuleConfigSavesTheContentsStartAndEndTimesAndRefusesAnHourPastTheDay()
            Using Licence.Grant("B05473C3-6DE0-4d81-9E81-F4E90E947E26")
                Dim page As PortalValues.PortalPage = Nothing
                Dim b = NewEditor(page)
                Dim frame = Insert(b, page, "htmlview", "Hours")
                b.Open("WFContent/Modules/ModuleConfig.aspx", frame.Query).Set("dpkstart", "6/10/2030").Set("txtstarttime", "25:99")
                b.Set("dpkend", "6/20/2030").Set("txtendtime", "18:30").Click("btnok")
                Assert.Equal("HH:MM", AdminScreensTests.Shown(b, "vlstarttime"))
                Assert.Null(AdminScreensTests.Shown(b, "vlendtime"))

                b.Set("txtstarttime", "08:00").Click("btnok")
                Assert.Contains(CloseRefresh, b.Html)
                Dim config = PortalMng.Content.Config.GetInfo(frame.ContentId)
                Assert.Equal(New Date(2030, 6, 10, 8, 0, 0), config.StartDate.Value)
                Assert.Equal(New Date(2030, 6, 20, 18, 30, 0), config.EndDate.Value)

                b.Open("WFContent/Modules/ModuleConfig.aspx", frame.Query)
                Assert.Equal("8:00 AM", b.Field("txtstarttime"))
                b.Click("btnok")
                Assert.Null(AdminScreensTests.Shown(b, "vlstarttime"))
                Assert.Contains(CloseRefresh, b.Html)
                Assert.Equal(New Date(2030, 6, 10, 8, 0, 0), PortalMng.Content.Config.GetInfo(frame.ContentId).StartDate.Value)
            End Using
        End Sub

        <Fact>
        Public Sub AConfigurePageTurnsAwayAUserWhoDoesNotEditTheContent()
            Using Licence.Grant("B05473C3-6DE0-4d81-9E81-F4E90E947E26")
                Dim page As PortalValues.PortalPage = Nothing
                Dim frame = Insert(NewEditor(page), page, "htmlview", "Hours")
                Dim other As PortalValues.PortalPage = Nothing
                Dim stranger = NewEditor(other)
                Configure(stranger, frame)
                Assert.EndsWith("AccessDenied.htm", stranger.Answer.Location)
                Assert.Null(Modules.HTMLView.GetInfo(frame.ContentId))
            End Using
        End Sub

        <Fact>
        Public Sub DividerConfigAddsTheColumnsThatTheModuleLaysOut()
            Using Licence.Grant("0E818774-9CA7-4673-8E97-FAC8CE9D7A80")
                Dim page As PortalValues.PortalPage = Nothing
                Dim b = NewEditor(page)
                Dim frame = Insert(b, page, "divider", "Columns")
                Configure(b, frame).Set("txtname", "left").Set("txtwidth", "30%").Click("btnsave")
                b.Set("txtname", "right").Set("txtwidth", "70%").Uncheck("chkhascontent").Click("btnsave")
                Assert.Contains("<td>left</td><td>30%</td><td>1</td>", b.Html)
                Assert.Contains("<td>right</td><td>70%</td><td>2</td>", b.Html)
                b.Click("btnok")
                Assert.Contains(CloseRefresh, b.Html)

                ' a column that holds contents is a zone of its own, the other keeps its width empty
                Dim editor As String = OpenPage(b, page).Html
                Assert.Matches("<td width=""30%"" valign=""Top""><div id=""[^""]*DZleft_" & frame.ContentId & """", editor)
                Assert.Contains("blank.gif"" width=""70%""", editor)
            End Using
        End Sub

        <Fact>
        Public Sub DividerConfigSavesAnEditedColumnAndDeletesOne()
            Using Licence.Grant("0E818774-9CA7-4673-8E97-FAC8CE9D7A80")
                Dim page As PortalValues.PortalPage = Nothing
                Dim b = NewEditor(page)
                Dim frame = Insert(b, page, "divider", "Columns")
                Configure(b, frame).Set("txtname", "left").Set("txtwidth", "30%").Click("btnsave")
                b.Set("txtname", "right").Set("txtwidth", "70%").Click("btnsave")
                b.Click("lnkEdit_0").Set("txtwidth", "25%").Click("btnsave")
                b.Click("lnkDelete_1")
                Dim columns = Modules.Divider.List(frame.ContentId).ToList()
                Assert.Equal("left", Assert.Single(columns).Name)
                Assert.Equal("25%", columns(0).Width)
            End Using
        End Sub

        <Fact>
        Public Sub HeirConfigChoosesThePublishedContentThatTheBlockRepeats()
            Using Licence.Grant("B05473C3-6DE0-4d81-9E81-F4E90E947E26", "2C302F8B-DB33-436c-9AF1-1DD00E9725C1")
                Dim page As PortalValues.PortalPage = Nothing
                Dim b = NewEditor(page)
                Dim source = Insert(b, page, "htmlview", "Source")
                Configure(b, source).Set("edtContent", Uri.EscapeDataString("<p>Shared notice</p>")).Click("btnok")
                ' published (its content kept for approval) and approved, as the page's approver approves it
                OpenPage(b, page, RequestAction.Publish)
                OpenPage(b, page, RequestAction.Approve)

                Dim frame = Insert(b, page, "heir", "Copy")
                Assert.Equal("/WFContent/Modules/Heir/heir.aspx", frame.ConfigPage)
                ' the page picked in the portal lists its published contents
                Configure(b, frame).Change("ddlPortal", "-1").Change("ddlArea", "1").Set("ddlPage", page.Id.ToString()).Click("btnlist")
                b.Set("ddlcontent", source.ContentId.ToString()).Click("btnok")
                Assert.Contains(CloseRefresh, b.Html)
                Assert.Equal(2, Regex.Matches(OpenPage(b, page).Html, "<p>Shared notice</p>").Count)
            End Using
        End Sub

        <Fact>
        Public Sub PollConfigPicksThePollOfTheAreaThatTheModuleShows()
            Using Licence.Grant("CC7ED58F-8D8F-46e4-8525-07A395DD9057")
                NewRequest()
                Dim poll As New ModuleValues.Poll With {.AreaId = 1, .Question = NewLogin("Coffee or tea? "), .Published = True, .GraphType = 1, .Image = "", .Message = "", .Voted = ""}
                poll.Answers = New List(Of ModuleValues.PollAnswer) From {New ModuleValues.PollAnswer With {.Answer = "Coffee", .Poll = poll, .Image = "", .AltText = "", .Message = ""}}
                Modules.Poll.Create(poll)
                ' the site's lists learn of the poll saved in the test's own domain
                AdminScreensTests.SyncCache()
                Dim page As PortalValues.PortalPage = Nothing
                Dim b = NewEditor(page)
                Dim frame = Insert(b, page, "poll", "Poll")
                Assert.Equal("/WFContent/Modules/Poll/Poll.aspx", frame.ConfigPage)

                Configure(b, frame).Set("ddlpoll", poll.Id.ToString()).Click("btnok")
                Assert.Contains(CloseRefresh, b.Html)
                Assert.Contains(poll.Question, OpenPage(b, page).Html)
                ' and the page opens again with that poll chosen
                Assert.Equal(poll.Id.ToString(), Configure(b, frame).Field("ddlpoll"))
            End Using
        End Sub

        <Fact>
        Public Sub PopupConfigSetsTheWindowThatThePageOpens()
            Using Licence.Grant("BBAE510E-6E3B-4df2-A81A-559275039C17")
                Dim page As PortalValues.PortalPage = Nothing
                Dim b = NewEditor(page)
                Dim frame = Insert(b, page, "popup", "Notice")
                Assert.Equal("/WFContent/Modules/Popup/popup.aspx", frame.ConfigPage)

                Configure(b, frame).Set("txturl", "http://127.0.0.1/notice.htm").Set("txtwidth", "400").Set("txtheight", "300")
                b.Set("dpkstart", "1/2/2030").Set("txtstarttime", "08:30").Click("btnok")
                Assert.Contains(CloseRefresh, b.Html)
                Assert.Contains("PopUp : http://127.0.0.1/notice.htm[400,300]", OpenPage(b, page).Text)
                Assert.Equal(New Date(2030, 1, 2, 8, 30, 0), Modules.Popup.GetInfo(frame.ContentId).StartDate.Value)
            End Using
        End Sub

        <Fact>
        Public Sub WindowConfigSetsTheAddressThatTheModuleFrames()
            Using Licence.Grant("A7979F07-E0B2-40b7-9894-79C9A473BD1F")
                Dim page As PortalValues.PortalPage = Nothing
                Dim login As String = Nothing
                Dim b = NewEditor(page, login)
                Dim frame = Insert(b, page, "window", "Intranet")
                Assert.Equal("/WFContent/Modules/Window/Window.aspx", frame.ConfigPage)

                Configure(b, frame).Set("txturl", "http://127.0.0.1/intranet.htm").Set("txtwidth", "600").Set("txtheight", "400").Set("txtuserlogin", "who").Click("btnok")
                Assert.Contains(CloseRefresh, b.Html)
                ' the frame passes the visitor's login under the parameter's name
                Dim address As String = "http://127.0.0.1/intranet.htm?who=" & Enc.EncQueryStr(login)
                Assert.Contains("src=""" & HttpUtility.HtmlEncode(address) & """ width=""600"" height=""400""", OpenPage(b, page).Html)
            End Using
        End Sub

        <Fact>
        Public Sub PhoneBookConfigKeepsItsOwnContactsAndTheFieldsItLists()
            Using Licence.Grant("7C44DDE3-8893-436f-BBBF-1F88307174CD")
                Dim page As PortalValues.PortalPage = Nothing
                Dim b = NewEditor(page)
                Dim frame = Insert(b, page, "phonebook", "Phones")
                Assert.Equal("/WFContent/Modules/UserBook/UserBookConfig.aspx", frame.ConfigPage)

                ' a book of its own contacts, one added through the contact editor
                Configure(b, frame).Change("chkUseCustomItems", "on").Click("btAdd")
                Dim reception As String = NewLogin("Reception ")
                b.Set("txName", reception).Set("txExtension", "100").Click("btSave")
                Assert.Contains(">" & reception & "</a>", b.Html)
                ' listed when the page opens, with the extension (the fourth field) in the list
                b.Set("chkListOnLoad", "on").Set("rptFields$ctl04$chkDisplayInList", "on").Click("btnok")
                Assert.Contains(CloseRefresh, b.Html)
                Dim editor As String = OpenPage(b, page).Text
                Assert.Contains(reception, editor)
                Assert.Contains("100", editor)
            End Using
        End Sub

        <Fact>
        Public Sub PhoneBookDetailsShowAMembersDetailFields()
            Using Licence.Grant("7C44DDE3-8893-436f-BBBF-1F88307174CD")
                Dim page As PortalValues.PortalPage = Nothing
                Dim login As String = Nothing
                Dim b = NewEditor(page, login)
                Dim frame = Insert(b, page, "phonebook", "Phones")
                NewRequest()
                Dim user = DrataVia.AccessManagement.UserManager.GetUser(login)
                user.FullName = "Member " & login
                DrataVia.AccessManagement.UserManager.UpdateUser(user)

                ' as the name's details link of the book's list opens it
                b.Open("WFContent/Modules/UserBook/UserBookDetails.aspx", "UBID=" & HttpUtility.UrlEncode(Enc.EncNumber(frame.ContentId)) & "&ID=" & HttpUtility.UrlEncode(Enc.EncNumber(user.Id)))
                Assert.Contains("Member " & login, b.Text)
                Assert.Contains(login & "@example.test", b.Text)
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' The forms' content modules' configure pages (Lorvavex.Forms.UI), opened at the address their module names (the modules'
    ''' folder and ConfigPage) with the parameters that the content's frame in the page editor gives. Without the
    ''' setting that turns the new forms on, the modules hide themselves in the page and their frames offer no
    ''' configure button; the settings saved are what the modules read (their content's meta value).
    ''' </summary>
    Public Class FormModuleConfigPagesTests
        Inherits Forms.FormsSite

        '''<summary>A published form (fields Nome and Cidade) of the site's Home area, after the forms' setup.</summary>
        Private Shared ReadOnly Published As New Lazy(Of Lorvavex.Forms.Objects.FormularioConfig)(
            Function()
                InstallForms()
                Dim form = NewForm(1, "Nome", "Cidade")
                Publish(form)
                Return form
            End Function)

        '''<summary>The content's settings as the module reads them: its meta value, JSON.</summary>
        Private Shared Function Stored(Of T)(contentId As Integer, key As String) As T
            NewRequest()
            Dim values = CType(DrataVia.Library.Objects.GetObjectFromString(GetType(Hashtable), System.Configuration.SettingsSerializeAs.Binary, PortalMng.Content.Config.GetInfo(contentId).MetaValues), Hashtable)
            Return JsonConvert.DeserializeObject(Of T)(CStr(values(key)))
        End Function

        '''<summary>The start of the names of the report page's row of the form's field.</summary>
        Private Shared Function FieldRow(b As Browser, [alias] As String) As String
            Return Regex.Match(b.Html, "name=""(?:[^""]*\$)?(rptFields\$ctl\d+\$)hidAlias""[^>]*value=""" & [alias] & """").Groups(1).Value
        End Function

        <Fact>
        Public Sub FormModuleConfigKeepsTheFormAndTheActionsAfterItsSaved()
            Dim form = Published.Value
            ' the form published by the test's domain reaches the site's lists through its cache-sync handler
            AdminScreensTests.SyncCache()
            Using Licence.Grant("351A6EC9-1362-456B-B827-7406D72D0CE8", "502B4428-8C02-4fcf-AC19-A0CC2505BD96")
                Dim page As PortalValues.PortalPage = Nothing
                Dim b = ModuleConfigPagesTests.NewEditor(page)
                Dim frame = ModuleConfigPagesTests.Insert(b, page, "selbera | Form", "Order")
                b.Open("WFContent/Modules/LorvavexForms/LorvavexForm.aspx", frame.Query).Change("ddlForms", form.Apelido)
                ' the closing text, set through its own control
                b.Set("ddlActions", "CLOSETEXT").Click("btnAddAction").Set("edtText", Uri.EscapeDataString("<p>Thank you</p>")).Click("btnSaveAction")
                Assert.Contains("<td>1</td><td>Close with text</td>", b.Html)
                b.Click("btnok")
                Assert.Contains(ModuleConfigPagesTests.CloseRefresh, b.Html)

                Dim config = Stored(Of Lorvavex.Forms.Structs.ContentModuleConfig)(frame.ContentId, "zuriformconfig")
                Assert.Equal(form.Apelido, config.FormAlias)
                Dim action = Assert.Single(config.Actions)
                Assert.Equal({"CLOSETEXT", "<p>Thank you</p>"}, {action.ModuleIdentifier, Text.Encoding.UTF8.GetString(Convert.FromBase64String(action.Configuration))})
                ' the page opens again with the form and its action
                b.Open("WFContent/Modules/LorvavexForms/LorvavexForm.aspx", frame.Query)
                Assert.Equal(form.Apelido, b.Field("ddlForms"))
                Assert.Contains("<td>Close with text</td>", b.Html)
            End Using
        End Sub

        <Fact>
        Public Sub ReportModuleConfigKeepsTheColumnsFiltersSortAndCharts()
            Dim form = Published.Value
            ' the form published by the test's domain reaches the site's lists through its cache-sync handler
            AdminScreensTests.SyncCache()
            Using Licence.Grant("6573ED14-FBF3-4270-AE4F-61FC7212ACF5", "502B4428-8C02-4fcf-AC19-A0CC2505BD96")
                Dim page As PortalValues.PortalPage = Nothing
                Dim b = ModuleConfigPagesTests.NewEditor(page)
                Dim frame = ModuleConfigPagesTests.Insert(b, page, "selbera | report", "Orders")
                b.Open("WFContent/Modules/LorvavexForms/LorvavexReport.aspx", frame.Query).Change("ddlForms", form.Apelido)
                ' the city first, searched by its values, then the name under a title of its own
                Dim nome As String = FieldRow(b, "Nome"), cidade As String = FieldRow(b, "Cidade")
                b.Set(nome & "chkShow", "on").Set(nome & "txtFieldTitle", "Name").Set(nome & "txtFieldOrder", "2")
                b.Set(cidade & "chkShow", "on").Set(cidade & "txtFieldOrder", "1").Set(cidade & "ddlFilterType", "VALUES")
                b.Set("ddlFilterField", "Cidade").Set("ddlOperation", "!=").Set("txtFilterValue", "Porto").Click("btnAddFilter")
                b.Set("ddlOrderField", "Nome").Click("btnAddOrder")
                b.Set("txtChartTitle", "By city").Set("ddlChartType", "PIE").Set("ddlGroupBy", "Cidade").Click("btnAddChart")
                b.Set("txtTitle", "Orders").Set("ddlReportMode", "4").Set("txtPageSize", "20").Click("btnok")
                Assert.Contains(ModuleConfigPagesTests.CloseRefresh, b.Html)

                Dim config = Stored(Of Lorvavex.Forms.Structs.ReportModuleConfig)(frame.ContentId, "zurireportconfig")
                Assert.Equal({form.Apelido, "Orders", "4", "20"}, {config.FormAlias, config.Title, CInt(config.ReportMode).ToString(), config.PageSize.ToString()})
                Assert.Equal({"1 Cidade VALUES", "2 Nome NONE Name"}, config.Fields.Select(Function(f) $"{f.Order} {f.Alias} {f.FilterType}{If(f.Title = f.Alias, "", " " & f.Title)}"))
                Assert.Equal("Cidade != Porto", config.Filters.Select(Function(f) $"{f.Alias} {f.Operation} {f.Value}").Single())
                Assert.Equal("1 Nome True", config.OrderBy.Select(Function(o) $"{o.Order} {o.Alias} {o.Ascending}").Single())
                Assert.Equal("By city PIE Cidade COUNT", config.Charts.Select(Function(c) $"{c.Title} {c.ChartType} {c.GroupByField} {c.ValuesSource}").Single())
            End Using
        End Sub

    End Class

End Namespace
