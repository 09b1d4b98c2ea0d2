Imports DrataVia.Library.Encryption
Imports DrataVia.Globalization

''' <summary>
''' Configure page of the popup module (Popup.ConfigPage): the address the block opens in a window, the
''' window's size and the dates between which the page opens it.
''' </summary>
Partial Public Class PopupConfig
    Inherits System.Web.UI.Page

    Private ReadOnly Property ContentId As Integer
        Get
            Return DecNumber(Request("ID"))
        End Get
    End Property

    Private Sub PopupConfig_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only an editor of the content opens its settings, as ModuleConfig checks.
        If Not DrataVia.ValdaRex.PortalCore.Security.User.IsContentEditor(ContentId) Then
            Response.Redirect(DrataVia.ValdaRex.Management.Settings.AppSettings.Paths.Root & "AccessDenied.htm")
        End If
        If Not Page.IsPostBack Then
            TrataRegionalization()
            RestoreValues()
        End If
        Page.Title = Glossary.GetText("configuration", Nothing)
    End Sub

    Private Sub TrataRegionalization()
        lblwidth.Text = Glossary.GetText("width", Nothing)
        lblheight.Text = Glossary.GetText("height", Nothing)
        lblstart.Text = Glossary.GetText("enterdate", Nothing)
        lblend.Text = Glossary.GetText("leavedate", Nothing)
        vlstarttime.ErrorMessage = "HH:MM"
        vlendtime.ErrorMessage = "HH:MM"
        btnok.Text = Glossary.GetText("ok", Nothing)
        btncancel.Value = Glossary.GetText("cancel", Nothing)
    End Sub

    ''' <summary>
    ''' Dates are shown as ModuleConfig shows a content's dates: the day in the date picker and the
    ''' time beside it.
    ''' </summary>
    Private Sub RestoreValues()
        Dim info As ValueObjects.Popup = Management.Popup.GetInfo(ContentId)
        If info Is Nothing Then Return
        txturl.Text = If(info.Url, String.Empty)
        txtwidth.Text = If(info.Width, String.Empty)
        txtheight.Text = If(info.Height, String.Empty)
        If info.StartDate.HasValue Then
            dpkstart.Text = Library.DateTime.ToShortDate(info.StartDate.Value)
            txtstarttime.Text = info.StartDate.Value.ToString("HH:mm")
        End If
        If info.EndDate.HasValue Then
            dpkend.Text = Library.DateTime.ToShortDate(info.EndDate.Value)
            txtendtime.Text = info.EndDate.Value.ToString("HH:mm")
        End If
    End Sub

    Private Sub btnok_Click(sender As Object, e As EventArgs) Handles btnok.Click
        If Not Page.IsValid Then Return
        Dim info As ValueObjects.Popup = Management.Popup.GetInfo(ContentId)
        Dim isNew As Boolean = info Is Nothing
        If isNew Then info = New ValueObjects.Popup With {.ContentId = ContentId}
        info.Url = txturl.Text.Trim()
        info.Width = txtwidth.Text.Trim()
        info.Height = txtheight.Text.Trim()
        ' An empty time leaves only the date, which CDate reads as midnight.
        info.StartDate = If(dpkstart.Text.Trim() = "", Nothing, CType(CDate(dpkstart.Text & " " & txtstarttime.Text), Date?))
        info.EndDate = If(dpkend.Text.Trim() = "", Nothing, CType(CDate(dpkend.Text & " " & txtendtime.Text), Date?))
        Dim saved As Boolean = If(isNew, Management.Popup.Create(info) <> 0, Management.Popup.Update(info))
        If saved Then
            EditorManager1.CloseRefresh()
        Else
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" & Glossary.GetText("errwrite", Nothing) & "');", True)
        End If
    End Sub

End Class
