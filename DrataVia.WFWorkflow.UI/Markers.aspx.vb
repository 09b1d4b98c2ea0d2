' Lets an administrator view and edit the update settings for each named marker, and start an
' immediate value update for one marker. LoadMarkers reads the stored update configuration into
' mkrConfig before binding the marker names, so each repeater row can fill its checkbox, threshold
' and window fields. On save, the configuration is read again and every row's fields, keyed by the
' hidden marker name, are written back through SaveConfig before SaveUpdateConfig stores it. Both
' save and the update command finish with an alert and a fresh rebind, so the rows always show
' what was stored.
Imports DrataVia.WFWorkflow.Services
Imports DrataVia.WFWorkflow.Objects.MarkerList
Imports DrataVia.ValdaRex.PortalCore.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class Markers
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the configuration only during the request that binds the repeater. The page object is
    ''' rebuilt on each request, so the field is empty on postbacks until LoadMarkers or
    ''' btnsave_Click fills it again.
    ''' </summary>
    Private mkrConfig As MarkerUpdateConfig

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The access check runs on every request, postbacks included, before any label or data is
        ' loaded.
        ValdaRex.PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/WFWorkflow/Markers.aspx")
        If Not IsPostBack Then
            LoadLabels()
            LoadMarkers()
        End If

        Page.Title = MngGlossary.GetText("markersupdate")
    End Sub

    Private Sub LoadLabels()
        lblmarkerstitle.Text = MngGlossary.GetText("mkrtitle")
        lblmarkers.Text = MngGlossary.GetText("mkrtext")
        btnsave.Text = MngGlossary.GetText("mkrsave")
    End Sub

    Private Sub rptMarkers_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptMarkers.ItemDataBound
        If e.Item.ItemType = ListItemType.Item OrElse e.Item.ItemType = ListItemType.AlternatingItem Then
            ' The data source is Configuration.Marker.ListNames, so each data item is a marker
            ' name.
            Dim mkrname As String = CStr(e.Item.DataItem)
            DirectCast(e.Item.FindControl("phname"), PlaceHolder).Controls.Add(New LiteralControl(mkrname))
            ' The name is kept in a hidden field so that btnsave_Click can tell which marker a row
            ' belongs to after a postback.
            DirectCast(e.Item.FindControl("hidName"), HiddenField).Value = mkrname
            DirectCast(e.Item.FindControl("lblupdate"), Label).Text = MngGlossary.GetText("mkronlineupd")
            DirectCast(e.Item.FindControl("lblperiod"), Label).Text = MngGlossary.GetText("mkrthreshold")
            DirectCast(e.Item.FindControl("lblwindow"), Label).Text = MngGlossary.GetText("mkrupdwindow")

            ' Literal text placed between the window start and window end fields.
            DirectCast(e.Item.FindControl("lblTo"), Label).Text = " a "

            Dim btn = DirectCast(e.Item.FindControl("btnUpdate"), Button)
            btn.CommandName = "UPDATENOW"
            ' The marker name travels as the command argument to rptMarkers_ItemCommand.
            btn.CommandArgument = mkrname
            btn.Text = MngGlossary.GetText("mkrupdate")
            DirectCast(e.Item.FindControl("lblwarning"), Label).Text = MngGlossary.GetText("mkrupdwarning")

            ' mkrConfig is set only when LoadMarkers runs before DataBind. If it is empty, or the
            ' marker has no stored entry, the inputs keep the values from the markup.
            If Not IsNothing(mkrConfig) Then
                Dim cfg = mkrConfig.GetConfig(mkrname)
                If Not IsNothing(cfg) Then

                    'Chk Update
                    Dim chkupdate As HtmlInputCheckBox = DirectCast(e.Item.FindControl("chkupdate"), HtmlInputCheckBox)

                    ' When the global online markers flag is set, the checkbox is shown checked
                    ' whatever OnlineUpdate is stored for this marker.
                    If Configuration.Marker.HasGlobalOnlineMarkers Then
                        chkupdate.Checked = True

                    Else
                        chkupdate.Checked = cfg.OnlineUpdate
                    End If

                    'Threshold
                    Dim txtPeriod As TextBox = DirectCast(e.Item.FindControl("txtperiod"), TextBox)
                    If cfg.UpdateTimespan.HasValue Then
                        ' The TimeSpan default format is used, for example 1 day 2.5 hours gives
                        ' "1.02:30:00", so GetTimespan can parse it back on save.
                        txtPeriod.Text = cfg.UpdateTimespan.Value.ToString
                    Else
                        txtPeriod.Text = String.Empty
                    End If

                    'Window start
                    Dim txtStart As TextBox = DirectCast(e.Item.FindControl("txtStart"), TextBox)
                    If cfg.UpdateWindowStart.HasValue Then
                        txtStart.Text = cfg.UpdateWindowStart.Value.ToString
                    Else
                        txtStart.Text = String.Empty
                    End If

                    'Window end
                    Dim txtEnd As TextBox = DirectCast(e.Item.FindControl("txtEnd"), TextBox)
                    If cfg.UpdateWindowEnd.HasValue Then
                        txtEnd.Text = cfg.UpdateWindowEnd.Value.ToString
                    Else
                        txtEnd.Text = String.Empty
                    End If
                End If
            End If

        End If
    End Sub


    Private Sub LoadMarkers()
        mkrConfig = Configuration.Marker.GetUpdateConfig
        rptMarkers.DataSource = Configuration.Marker.ListNames
        rptMarkers.DataBind()
    End Sub

    Private Sub btnsave_Click(sender As Object, e As System.EventArgs) Handles btnsave.Click
        ' The configuration is read again here because the field does not survive the postback.
        mkrConfig = Configuration.Marker.GetUpdateConfig

        For Each item As RepeaterItem In rptMarkers.Items
            Dim mkrname As String = DirectCast(item.FindControl("hidName"), HiddenField).Value
            Dim chkupdate As HtmlInputCheckBox = DirectCast(item.FindControl("chkupdate"), HtmlInputCheckBox)

            'Threshold
            Dim txtPeriod As TextBox = DirectCast(item.FindControl("txtperiod"), TextBox)

            'Window start
            Dim txtStart As TextBox = DirectCast(item.FindControl("txtStart"), TextBox)

            'Window end
            Dim txtEnd As TextBox = DirectCast(item.FindControl("txtEnd"), TextBox)

            ' Each blank text box is saved as an empty TimeSpan?. Text that TimeSpan.Parse rejects
            ' raises an exception here, before anything is stored.
            mkrConfig.SaveConfig(mkrname, chkupdate.Checked, GetTimespan(txtPeriod.Text), _
                                 GetTimespan(txtStart.Text), GetTimespan(txtEnd.Text))
        Next

        Configuration.Marker.SaveUpdateConfig(mkrConfig)
        ' JavaScriptStringEncode escapes the glossary text so it fits inside the single-quoted
        ' alert literal.
        Me.Page.ClientScript.RegisterStartupScript(GetType(String), "ITEMUPDATED", String.Format("alert('{0}');", HttpUtility.JavaScriptStringEncode(MngGlossary.GetText("mkrsaveok"))), True)
        LoadMarkers()
    End Sub

    Private Sub rptMarkers_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptMarkers.ItemCommand
        If e.CommandName = "UPDATENOW" Then
            Dim mkrname As String = (e.CommandArgument.ToString())

            ' A True result shows the "started" message and False shows the "pending" one. Both
            ' glossary texts are formatted with the marker name as {0}.
            If Listagens.Markers.UpdateMarkerValues(mkrname) Then
                Me.Page.ClientScript.RegisterStartupScript(GetType(String), "ITEMUPDATED", String.Format("alert('{0}');", HttpUtility.JavaScriptStringEncode(String.Format(MngGlossary.GetText("mkrupdstarted"), mkrname))), True)
            Else
                Me.Page.ClientScript.RegisterStartupScript(GetType(String), "ITEMUPDATED", String.Format("alert('{0}');", HttpUtility.JavaScriptStringEncode(String.Format(MngGlossary.GetText("mkrupdpending"), mkrname))), True)
            End If
        End If

        ' The rebind runs for any command, not only UPDATENOW, so mkrConfig is loaded and the rows
        ' are refilled.
        LoadMarkers()
    End Sub

    ''' <summary>
    ''' Turns a blank or whitespace-only string into Nothing. Any other text goes through
    ''' TimeSpan.Parse, so "08:00" gives 8 hours and "2.00:00:00" gives 2 days.
    ''' </summary>
    Public Function GetTimespan(ByVal content As String) As TimeSpan?
        If Not String.IsNullOrWhiteSpace(content) Then
            Return TimeSpan.Parse(content)
        End If

        Return Nothing
    End Function
End Class
