' Renders a content module that shows a poll question with radio-button answers, records votes and
' displays results as a table or a chart. Page_Load loads the poll for the control's ID into
' ViewState and picks a view: not configured, results, or the voting form. On postbacks it
' rebuilds whichever panel was visible, so the dynamically added controls exist again.
' btnVote_Click reloads the poll, counts the checked answer, saves it and switches to results.
' Per-instance metadata flags steer these choices, and repeat votes are blocked through a user-id
' list on the poll or a cookie for anonymous visitors.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.BaseModules.Management
Imports DrataVia.ValdaRex.BaseModules.ValueObjects
Imports DrataVia.ValdaRex.Management


''' <summary>
'''		Summary of Poll.
''' </summary>
Public Class Poll1
    Inherits BaseModulesFactory

#Region "    Implements Methods"

    Public Overrides ReadOnly Property ModuleGUID() As String
        Get
            Return "CC7ED58F-8D8F-46e4-8525-07A395DD9057"
        End Get
    End Property

    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleName() As String
        Get
            Return "poll"
        End Get
    End Property

    Public Overrides ReadOnly Property ConfigPage() As String
        Get
            Return "Poll.aspx"
        End Get
    End Property

    ''' <summary>
    ''' Declares the per-instance settings read through GetMetaValue: three boolean flags that
    ''' default to False, and the "results" drop-down. Its item values are the GraphType codes that
    ''' ShowResult tests: 0 none, 1 table, 2 horizontal bars, 3 pie, 4 vertical bars, 5 donut.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection() As Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim oList As New Generic.List(Of DrataVia.ValdaRex.ValueObjects.Modules.Metadata)
            Dim oMeta As DrataVia.ValdaRex.ValueObjects.Modules.Metadata

            AddMetaData(oList, DrataVia.ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "resultonly", False)
            AddMetaData(oList, DrataVia.ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "resultlink", False)
            AddMetaData(oList, DrataVia.ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Boolean, "registeredonly", False)

            oMeta = New DrataVia.ValdaRex.ValueObjects.Modules.Metadata
            oMeta.DefaultValue = -1
            oMeta.InputType = DrataVia.ValdaRex.ValueObjects.Modules.Metadata.InputTypes.DropDown
            oMeta.PropertyName = "results"
            oMeta.PropertyTitle = "results"
            oMeta.Validation = String.Empty
            oMeta.ListItems = New System.Collections.Generic.List(Of System.Web.UI.WebControls.ListItem)
            ' -1 is the "select" entry; ShowResult treats -1 as "use the GraphType stored on the
            ' poll itself".
            oMeta.ListItems.Add(New ListItem(Glossary.GetText("msgselect", Nothing), -1))
            oMeta.ListItems.Add(New ListItem(Management.MngGlossary.GetText("noresults"), 0))
            oMeta.ListItems.Add(New ListItem(Management.MngGlossary.GetText("table"), 1))
            oMeta.ListItems.Add(New ListItem(Management.MngGlossary.GetText("verticalbars"), 4))
            oMeta.ListItems.Add(New ListItem(Management.MngGlossary.GetText("piechart"), 3))
            oMeta.ListItems.Add(New ListItem(Management.MngGlossary.GetText("horizontalbars"), 2))
            oMeta.ListItems.Add(New ListItem(Management.MngGlossary.GetText("donut"), 5))
            oList.Add(oMeta)


            Return oList
        End Get
    End Property

    Public Overrides Function DeleteContent(ByVal ContentId As Integer) As Boolean
        Management.Poll.Reference.Delete(ContentId)
        Return True
    End Function

    ''' <summary>
    ''' Links the new content id to the poll object loaded for the base content rather than to a
    ''' fresh poll. Success means Create returned a positive value.
    ''' </summary>
    Public Overrides Function DuplicateContent(ByVal BaseContentId As Integer, ByVal NewContentId As Integer) As Boolean
        Dim oContentBase As ValueObjects.Poll = Management.Poll.GetInfobyContentId(BaseContentId)

        Dim oContent As New PollContent
        oContent.ContentId = NewContentId
        oContent.Poll = oContentBase

        If (Management.Poll.Reference.Create(oContent) > 0) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Overrides Function ExportContent(ByVal ContentId As Integer) As String
        Return String.Empty
    End Function

    Public Overrides Function GetDependencies(ByVal ContentId As Integer) As System.Collections.ArrayList
    End Function

    Public Overrides Function ImportContent(ByVal ContentId As Integer, ByVal ContentConfig As String) As Boolean
    End Function

#End Region

#Region "   Properties"

    ''' <summary>
    ''' Keeps the loaded poll across postbacks so Page_Load only refetches it when it is missing or
    ''' the request asks for a refresh.
    ''' </summary>
    Private Property CurrentPoll() As ValueObjects.Poll
        Get
            Return ViewState("CurrentPoll")
        End Get
        Set(ByVal value As ValueObjects.Poll)
            ViewState.Add("CurrentPoll", value)
        End Set
    End Property

#End Region

#Region "    Methods"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Insert user code to initialize the page here
        If (CurrentPoll Is Nothing Or Settings.Request.NeedsRefresh) Then
            Modules.GetByGuid(Me.ModuleGUID)
            ' The control's ID doubles as the content id that keys the poll.
            CurrentPoll = Management.Poll.GetInfobyContentId(Me.ID)
            If (CurrentPoll Is Nothing OrElse CurrentPoll.Id < 1) Then
                ShowNotConfigured()
            Else
                If GetMetaValue("resultonly") Then
                    ShowResultPanel()
                Else
                    ' With registeredonly set, an anonymous or unidentified user (Id below 1) sees
                    ' results instead of the form.
                    If (GetMetaValue("registeredonly") AndAlso (Settings.CurrentUser Is Nothing OrElse Settings.CurrentUser.Id < 1)) Then
                        ShowResult()
                    Else
                        'Default
                        If (CurrentPoll.Unique AndAlso AlreadyVoted()) Then
                            ShowResult()
                        Else
                            CreatePoll()
                        End If
                    End If
                End If
            End If
        Else
            ' Postback path: recreate the radio buttons so btnVote_Click can find the checked one;
            ' otherwise redraw the results.
            If pnlvote.Visible Then
                CreatePoll()
            Else
                ShowResult()
            End If
        End If
    End Sub

    Private Sub ShowNotConfigured()
        pnlvote.Visible = False
        pnlresult.Visible = True
        lblmessage.Text = Management.MngGlossary.GetText("confignotfound")
        btnshowresults.Visible = False
    End Sub

    ''' <summary>
    ''' With resultlink set, results wait behind btnshowresults; without it they are shown at once.
    ''' </summary>
    Private Sub ShowResultPanel()
        pnlvote.Visible = False
        pnlresult.Visible = True
        If GetMetaValue("resultlink") Then
            btnshowresults.Visible = True
            btnshowresults.Text = Management.MngGlossary.GetText("showresult")
        Else
            ShowResult()
        End If
    End Sub

    Protected Sub btnshowresults_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnshowresults.Click
        If btnshowresults.Visible Then ShowResult()
    End Sub

    ''' <summary>
    ''' Registered users are matched against the semicolon-separated Voted list as whole entries, so
    ''' id "12" does not match an entry "112". Anonymous visitors count as voted when the
    ''' POLL&lt;id&gt; cookie is present, whatever its value.
    ''' </summary>
    Private Function AlreadyVoted() As Boolean
        Dim ret As Boolean = False
        If Not Settings.CurrentUser Is Nothing AndAlso Settings.CurrentUser.Id > 0 Then
            Dim VotedUsers As String() = CurrentPoll.Voted.Split(CType(";", Char))
            If Not VotedUsers Is Nothing AndAlso VotedUsers.Contains(Settings.CurrentUser.Id.ToString()) Then
                ret = True
            End If
        Else
            'Anonimo
            If (Me.Request.Cookies("POLL" & CurrentPoll.Id) IsNot Nothing) Then
                ret = True
            End If
        End If
        Return ret
    End Function

    Private Sub CreatePoll()
        'Cria a tabela pai
        pnlvote.Visible = True
        pnlresult.Visible = False

        lbltitle.Text = CurrentPoll.Question
        If Not String.IsNullOrEmpty(CurrentPoll.Image.Trim()) Then
            imgtitle.ImageUrl = Area.GetPath(Settings.Request.CurrentPage.Area.Id) & CurrentPoll.Image
            imgtitle.Visible = True
        Else
            imgtitle.Visible = False
        End If

        btnVote.Text = Management.MngGlossary.GetText("vote")

        ' itmCount is 1-based, so the first answer opens the table and later answers either start
        ' a new row or a new cell.
        Dim itmCount As Integer = 1

        ' Guards the Mod below against division by zero.
        If CurrentPoll.Columns = 0 Then
            CurrentPoll.Columns = 1
        End If

        'Varredura nas respostas (respostas)
        For Each Response As PollAnswer In CurrentPoll.Answers
            If itmCount = 1 Then
                phanswers.Controls.Add(New LiteralControl("<TABLE cellSpacing=""0"" cellPadding=""0"" width=""100%"" border=""0"">"))
                phanswers.Controls.Add(New LiteralControl("<TR><TD align=""left"" valign=""middle"">"))
            ElseIf (itmCount - 1) Mod CInt(CurrentPoll.Columns) = 0 Then
                phanswers.Controls.Add(New LiteralControl("</TD></TR><TR><TD align=""left"" valign=""middle"">"))
            Else
                phanswers.Controls.Add(New LiteralControl("</TD><TD align=""left"" valign=""middle"">"))
            End If

            Dim rdb As New RadioButton
            ' The answer Id is encoded in the control ID; btnVote_Click strips "SEL_" to recover
            ' it.
            rdb.ID = "SEL_" & Response.Id
            ' A shared group name makes the buttons mutually exclusive in the browser.
            rdb.GroupName = "PollItem"
            rdb.CssClass = "EnqueteItens"
            If Not String.IsNullOrEmpty(Response.Answer.Trim()) Then
                rdb.Text = Response.Answer.ToString().Trim()
            End If
            rdb.EnableViewState = True
            phanswers.Controls.Add(rdb)

            If Not String.IsNullOrEmpty(Response.Image.Trim()) Then
                Dim img As New Image
                img.ImageUrl = Area.GetPath(Settings.Request.CurrentPage.Area.Id) & Response.Image
                img.BorderStyle = BorderStyle.None
                phanswers.Controls.Add(img)
            End If
            itmCount = itmCount + 1
        Next

        ' Closes the table only if one was opened, so a poll with no answers emits no markup.
        If itmCount > 1 Then
            phanswers.Controls.Add(New LiteralControl("</TD></TR></TABLE><br>"))
        End If

        ' In edit mode the form is shown but cannot submit a vote.
        If Settings.Request.IsEditMode Then
            btnVote.Enabled = False
        End If
    End Sub

    Protected Sub btnVote_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnVote.Click
        'achar o voto selecionado
        'Contabilizar os votos
        Dim AnswerMessage As String = String.Empty
        Dim AnswerFound As Boolean = False

        ' Reloads the poll from storage instead of using the ViewState copy, so the increment
        ' applies to the latest stored counts.
        CurrentPoll = Management.Poll.GetInfobyContentId(Me.ID)
        For Each ctl As Control In phanswers.Controls
            If TypeOf ctl Is RadioButton Then
                Dim seletor As RadioButton = CType(ctl, RadioButton)
                If seletor.Checked Then
                    Dim aid As Integer = CInt(seletor.ID.Replace("SEL_", String.Empty))
                    'search for the answer
                    For Each Response As PollAnswer In CurrentPoll.Answers
                        If Response.Id = aid Then
                            ' For Unique polls the count is raised only on a first vote, but
                            ' Update still runs and the answer's message is still shown.
                            If CurrentPoll.Unique Then
                                If Not AlreadyVoted() Then
                                    Response.Votes += 1
                                    SetUserVoted()
                                End If
                            Else
                                Response.Votes += 1
                            End If
                            AnswerMessage = Response.Message
                            'UPDATE POLL (vote)
                            Management.Poll.Update(CurrentPoll)
                            AnswerFound = True
                            Exit For
                        End If
                    Next
                    ' Leaves the outer control loop once the selected answer is handled; only one
                    ' selection is counted per click.
                    If AnswerFound Then Exit For
                End If
            End If
            If AnswerFound Then Exit For
        Next

        ShowResult(AnswerMessage)
    End Sub

    Private Sub SetUserVoted()
        If Not Settings.CurrentUser Is Nothing AndAlso Settings.CurrentUser.Id > 0 Then
            ' Appends "id;" so AlreadyVoted's Split(";") yields the id as its own entry, plus a
            ' trailing empty entry.
            CurrentPoll.Voted += Settings.CurrentUser.Id.ToString() & ";"
        Else
            'Anonimo
            Dim Message As New HttpCookie("POLL" & CurrentPoll.Id, CStr(True))
            Message.HttpOnly = True
            Message.Expires = Now.AddYears(1)
            Message.Secure = Request.IsSecureConnection
            Response.Cookies.Add(Message)
        End If
    End Sub

    ''' <summary>
    ''' A non-empty CustomMessage (the chosen answer's message after a vote) takes priority;
    ''' otherwise the poll's Message is shown, falling back to the Question, and resultonly always
    ''' shows the Question.
    ''' </summary>
    Private Sub ShowResult(Optional CustomMessage As String = "")
        btnshowresults.Visible = False

        pnlresult.Visible = True
        pnlvote.Visible = False

        If Not String.IsNullOrEmpty(CustomMessage) Then
            lblmessage.Text = CustomMessage
        Else
            If GetMetaValue("resultonly") Then
                lblmessage.Text = CurrentPoll.Question
            Else
                If String.IsNullOrEmpty(CurrentPoll.Message) Then
                    lblmessage.Text = CurrentPoll.Question
                Else
                    lblmessage.Text = CurrentPoll.Message
                End If
            End If
        End If

        Dim GraphType As Short
        ' A module-level choice other than -1 overrides the poll's own GraphType.
        If GetMetaValue("results") <> -1 Then
            GraphType = GetMetaValue("results")
        Else
            GraphType = CurrentPoll.GraphType
        End If

        'contar votos
        Dim TotalVotes As Integer = 0
        For Each Answer As PollAnswer In CurrentPoll.Answers
            TotalVotes += Answer.Votes
        Next
        For Each Answer As PollAnswer In CurrentPoll.Answers
            ' Rewrites each Message as "votes [percent%]", rounded by the "{0:0}" format. With
            ' votes 1 and 2 the total is 3, giving "1 [33%]" and "2 [67%]". A total of 0 shows 0%
            ' rather than dividing by zero.
            Answer.Message = Answer.Votes & " [" & String.Format("{0:0}", If(TotalVotes > 0, (Answer.Votes / TotalVotes) * 100, 0)) & "%]"
        Next

        phresult.Visible = True
        ' Code 0 hides the result area and 1 renders the HTML table; every other code goes to
        ' DrawGraph.
        If GraphType = 0 Then
            phresult.Visible = False
        ElseIf GraphType = 1 Then
            ShowTable()
        Else
            DrawGraph(GraphType)
        End If
    End Sub


    ''' <summary>
    ''' Labels each row with AltText, falling back to Answer and then to the image path. The right
    ''' column shows the count text that ShowResult built.
    ''' </summary>
    Private Sub ShowTable()
        phresult.Controls.Add(New LiteralControl("<TABLE cells width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""3"">"))
        For Each Answer As PollAnswer In CurrentPoll.Answers
            phresult.Controls.Add(New LiteralControl("<TR><TD width=""65%"">"))
            If Answer.AltText.Trim() <> String.Empty Then
                phresult.Controls.Add(New LiteralControl(Answer.AltText.Trim()))
            ElseIf Answer.Answer.Trim() <> String.Empty Then
                phresult.Controls.Add(New LiteralControl(Answer.Answer.Trim()))
            Else
                phresult.Controls.Add(New LiteralControl(Answer.Image.Trim()))
            End If

            If Answer.Image.Trim() <> String.Empty Then
                Dim img As New Image
                img.ImageUrl = Area.GetPath(Settings.Request.CurrentPage.Area.Id) & Answer.Image
                img.BorderStyle = BorderStyle.None
                phresult.Controls.Add(img)
            End If
            phresult.Controls.Add(New LiteralControl("</TD><TD align=""right"" valign=""middle"" width=""35%"" class=""EnqueteItens"">"))
            phresult.Controls.Add(New LiteralControl(Answer.Message))
            phresult.Controls.Add(New LiteralControl("</TD></TR>"))
        Next
        phresult.Controls.Add(New LiteralControl("</TABLE>"))
    End Sub

    ''' <summary>
    ''' Values under 50 pixels fall back to 250 x 200. Only codes 2 to 5 add a series, so any other
    ''' code binds a chart with no series.
    ''' </summary>
    Private Sub DrawGraph(GraphType As Integer)
        If CurrentPoll.GraphWidth < 50 Then CurrentPoll.GraphWidth = 250
        If CurrentPoll.GraphHeight < 50 Then CurrentPoll.GraphHeight = 200
        chtResultado.Width = Unit.Pixel(CurrentPoll.GraphWidth)
        chtResultado.Height = Unit.Pixel(CurrentPoll.GraphHeight)

        'desenhar grafico
        chtResultado.ChartTitle.Text = CurrentPoll.Question

        chtResultado.PlotArea.Series.Clear()
        chtResultado.Legend.Appearance.Visible = True
        chtResultado.Legend.Appearance.Position = Telerik.Web.UI.HtmlChart.ChartLegendPosition.Right
        ' Category labels and bar or column groups come from each answer's Answer property; pie
        ' and donut slices use it as their name.
        chtResultado.PlotArea.XAxis.DataLabelsField = "Answer"

        Select Case GraphType
            Case 2 '"Barras Horizontais" '2
                Dim GraphSeriesA As New Telerik.Web.UI.BarSeries
                GraphSeriesA.GroupName = "Answer"
                GraphSeriesA.LabelsAppearance.Visible = False
                ' The tooltip shows dataItem.Message, which holds the count and percent only
                ' because ShowResult rewrote it before calling here.
                GraphSeriesA.TooltipsAppearance.ClientTemplate = "#=dataItem.Message#"
                GraphSeriesA.DataFieldY = "Votes"
                chtResultado.PlotArea.Series.Add(GraphSeriesA)
            Case 4 '"Barras Verticais"
                Dim GraphSeriesA As New Telerik.Web.UI.ColumnSeries
                GraphSeriesA.GroupName = "Answer"
                GraphSeriesA.LabelsAppearance.Visible = False
                GraphSeriesA.TooltipsAppearance.ClientTemplate = "#=dataItem.Message#"
                GraphSeriesA.DataFieldY = "Votes"
                chtResultado.PlotArea.Series.Add(GraphSeriesA)
            Case 3 '"Pizza"
                Dim GraphSeriesA As New Telerik.Web.UI.PieSeries
                GraphSeriesA.NameField = "Answer"
                GraphSeriesA.LabelsAppearance.Visible = False
                GraphSeriesA.TooltipsAppearance.ClientTemplate = "#=dataItem.Message#"
                GraphSeriesA.DataFieldY = "Votes"
                chtResultado.PlotArea.Series.Add(GraphSeriesA)
            Case 5 '"Donut" 
                Dim GraphSeriesA As New Telerik.Web.UI.DonutSeries
                GraphSeriesA.NameField = "Answer"
                GraphSeriesA.LabelsAppearance.Visible = False
                GraphSeriesA.TooltipsAppearance.ClientTemplate = "#=dataItem.Message#"
                GraphSeriesA.DataFieldY = "Votes"
                chtResultado.PlotArea.Series.Add(GraphSeriesA)
        End Select

        ' Binds the poll's answers directly, taking the Y values from their Votes property.
        chtResultado.DataSource = CurrentPoll.Answers
        chtResultado.DataBind()
        chtResultado.Visible = True
    End Sub

#End Region

End Class
