' Lets a content editor change how one content item is displayed: title, style, size, container,
' reader and editor groups, show dates and an optional index. On the first request it fills in the
' label texts and the container list, decrypts the ID query value, checks edit rights and then
' loads the stored configuration into the form. ContentId and Published are kept in view state so
' they are still there on postbacks. On OK it reloads the stored configuration, overwrites it from
' the form, saves it, and then closes the editor or shows an alert.
Imports DrataVia.Library
Imports DrataVia.Globalization
Imports DrataVia.DataMapper
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.ValueObjects.Modules
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Controls.Content
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Monitoring
Imports DrataVia.ServerControls

Public Class ModuleConfig
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Kept in view state so it survives postbacks; reads 0 when never set, which btnok_Click
    ''' treats as having no content to save.
    ''' </summary>
    Public Property ContentId As Integer
        Get
            If ViewState("ContentId") Is Nothing Then
                Return 0
            Else
                Return CInt(ViewState("ContentId"))
            End If
        End Get
        Set(value As Integer)
            ViewState.Add("ContentId", value)
        End Set
    End Property

    ''' <summary>
    ''' Set from the stored configuration in RestoreValues and read by LoadScripts on every request;
    ''' reads False until set.
    ''' </summary>
    Public Property Published As Boolean
        Get
            If ViewState("Published") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState("Published"))
            End If
        End Get
        Set(value As Boolean)
            ViewState.Add("Published", value)
        End Set
    End Property


    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Only the first request fills the form; postbacks rely on view state for the controls and
        ' for both properties.
        If Not Me.Page.IsPostBack Then
            TrataRegionalization()
            LoadContainers()

            ' A missing ID sends the user to the access denied page; otherwise the decrypted
            ' number must pass the editor check before any values are shown.
            If Not String.IsNullOrEmpty(Request("ID")) Then
                ContentId = Encryption.DecNumber(Request("ID"))
                If Not PortalCore.Security.User.IsContentEditor(ContentId) Then
                    Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
                End If

                ' Runs after LoadContainers so the stored container can be found in the list.
                RestoreValues()
            Else
                Response.Redirect(Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
            End If
        End If
        ' Runs on every request, and on the first one after RestoreValues, so Published already
        ' holds the stored value.
        LoadScripts()
        ' For ContentId 42 the title ends in " [42]".
        Me.Title = Glossary.GetText("configuration") & " [" & ContentId & "]"
    End Sub

    ''' <summary>
    ''' Builds the client function AlertReadOnly, which shows an alert when the checkbox passed to
    ''' it is unchecked; the text depends on Published.
    ''' </summary>
    Private Sub LoadScripts()
        Dim script As String

        script = "function AlertReadOnly(checkboxitem) {" & vbCrLf
        script += "   if (checkboxitem.checked != true) {" & vbCrLf

        If Published Then
            script += "       alert('" & MngGlossary.GetText("alertpublished") & "');" & vbCrLf
        Else
            script += "       alert('" & MngGlossary.GetText("alertpublish") & "');" & vbCrLf
        End If

        ' The two braces close both the if block and the function.
        script += "   }}" & vbCrLf
        Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType, "ReadOnlyScript", script, True)

    End Sub

    Private Sub LoadContainers()
        ' Skips rebinding when the list already has items, so the current selection is kept.
        If lstcontainer.Items.Count > 0 Then Exit Sub
        ' Containers are sorted by title; the item values are container ids, which RestoreValues
        ' matches against ContainerId.
        Dim orders As New List(Of DMPAttributes.Interfaces.ISortCriteria) From {Sort.CreateSortCriteria("Title")}

        lstcontainer.DataTextField = "Title"
        lstcontainer.DataValueField = "Id"
        lstcontainer.DataSource = Management.Container.List(orders)
        lstcontainer.DataBind()
    End Sub

    Private Sub TrataRegionalization()
        Me.lbltitle.Text = Glossary.GetText("title")
        Me.lblcss.Text = MngGlossary.GetText("itemstyle")
        Me.lblheight.Text = Glossary.GetText("height")
        Me.lblwidth.Text = Glossary.GetText("width")
        Me.lblstart.Text = Glossary.GetText("enterdate")
        Me.lblend.Text = Glossary.GetText("leavedate")
        Me.lblindex.Text = MngGlossary.GetText("msgindex")
        Me.lblcontainer.Text = Glossary.GetText("container")
        Me.lblreaders.Text = Glossary.GetText("groupsaccess")
        Me.lbleditors.Text = Glossary.GetText("groupsedit")
        Me.btnok.Text = Glossary.GetText("ok")
        Me.btncancel.Value = Glossary.GetText("cancel")

        Me.vlstarttime.ErrorMessage = "HH:MM"
        Me.vlendtime.ErrorMessage = "HH:MM"

        ' The index section is hidden when the indexer module setting is empty; RestoreValues and
        ' btnok_Click only use the indexer while it is visible.
        If String.IsNullOrEmpty(Library.Settings.GetSetting(Of String)("ValdaRex.IndexerModule")) Then indexcontrol.Visible = False
    End Sub

    Private Sub RestoreValues()
        Dim cc As ContentConfig = Management.Content.Config.GetInfo(ContentId)

        txttitle.Text = cc.Title
        txtcss.Text = If(cc.CssClass, String.Empty)
        txtheight.Text = cc.Height
        txtwidth.Text = cc.Width

        'Sets Container Selection
        If lstcontainer.Items.FindByValue(CStr(cc.ContainerId)) IsNot Nothing Then
            ' Clearing first leaves exactly one item selected; if the stored container is not in
            ' the list, the default selection stays.
            lstcontainer.ClearSelection()
            lstcontainer.Items.FindByValue(CStr(cc.ContainerId)).Selected = True
        End If

        lstreaders.SelectedValues = cc.Readers
        lsteditors.SelectedValues = cc.Editors

        ' A missing date clears both boxes; otherwise the value is split into a short date and a
        ' short time, which btnok_Click joins again.
        If Not cc.StartDate.HasValue Then
            dpkstart.Text = ""
            txtstarttime.Text = ""
        Else
            dpkstart.Text = DateTime.ToShortDate(cc.StartDate)
            txtstarttime.Text = cc.StartDate.Value.ToShortTimeString
        End If

        If Not cc.EndDate.HasValue Then
            dpkend.Text = ""
            txtendtime.Text = ""
        Else
            dpkend.Text = DateTime.ToShortDate(cc.EndDate)
            txtendtime.Text = cc.EndDate.Value.ToShortTimeString
        End If

        Published = cc.ContentInfo.Published

        If indexcontrol.Visible AndAlso Not String.IsNullOrEmpty(cc.ContentIndex) Then
            Dim index As New Dictionary(Of String, String)
            ' The stored format is "key=value|" pairs, e.g. "a=1|b=2|" splits into "a=1", "b=2"
            ' and a trailing empty piece that is skipped.
            Dim tmparr As String() = cc.ContentIndex.Split("|"c)
            For i As Integer = 0 To UBound(tmparr)
                If tmparr(i) <> "" Then
                    ' The key is the text before the first "=" and the value is the next segment,
                    ' so "a=1" adds key "a" with value "1".
                    index.Add(tmparr(i).Split("="c)(0), tmparr(i).Split("="c)(1))
                End If
            Next

            CType(idxIndexer.LoadedControl, IIndexer).LoadIndex(index)
        End If

        cc = Nothing
    End Sub

    Protected Sub btnok_Click(sender As Object, e As System.EventArgs) Handles btnok.Click
        Try
            ' Nothing is saved when no content id was loaded.
            If ContentId = 0 Then Exit Sub

            'Gets Content Configuration
            Dim conf As ContentConfig = Management.Content.Config.GetInfo(ContentId)

            ' Starts from the stored configuration, so fields not on the form keep their stored
            ' values, apart from those set to fixed values below.
            With conf
                .Title = txttitle.Text
                .CssClass = txtcss.Text
                .Height = txtheight.Text
                .Width = txtwidth.Text

                'Not needed here
                .BgColor = String.Empty
                .BorderColor = String.Empty

                .ContainerId = CInt(lstcontainer.SelectedValue)
                .BypassApproval = True
                .ShowinPrintMode = True
                .Collapsed = False
                .LocalOnly = False

                .Readers = lstreaders.SelectedValues
                .Editors = lsteditors.SelectedValues
                ' An empty date stores Nothing; otherwise the date and time texts are joined with
                ' a space and parsed by CDate.
                If dpkstart.Text = "" Then
                    .StartDate = Nothing
                Else
                    .StartDate = CDate(dpkstart.Text & " " & txtstarttime.Text)
                End If

                If dpkend.Text = "" Then
                    .EndDate = Nothing
                Else
                    .EndDate = CDate(dpkend.Text & " " & txtendtime.Text)
                End If

                ' Rebuilt on each save in the format RestoreValues reads, e.g. keys a=1 and b=2
                ' give "a=1|b=2|"; it stays empty while the indexer is hidden.
                .ContentIndex = ""
                If indexcontrol.Visible Then
                    Dim index As Dictionary(Of String, String) = CType(idxIndexer.LoadedControl, IIndexer).CreateIndex
                    For Each item As String In index.Keys
                        .ContentIndex += item & "=" & index(item) & "|"
                    Next
                End If
            End With

            ' On success the editor closes and refreshes; on failure a localized update error
            ' alert is shown.
            If Management.Content.Config.Update(conf) Then
                EditorManager1.CloseRefresh()
            Else
                Me.Page.ClientScript.RegisterStartupScript(Me.Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatef"), MngGlossary.GetText("configuration").ToLower) & "');", True)
            End If

            Return
        Catch ex As Exception
            ' Any exception, including a date or container value that cannot be parsed, is only
            ' raised as a monitoring event, and no alert is shown.
            Monitoring.Events.Raise(EventTypes.Exception, "Content.ModuleConfig", ex.Message, EventCodes.CONTENT_CREATE, ex)
        End Try
    End Sub

End Class
