' Admin dialog page that deletes audit log entries for a chosen date range and an optional
' category. Page_Load checks admin access on every request. On the first load only, it localizes
' the labels, sets both dates to today and fills the category list. The OK handler needs both
' dates and widens the end date to cover its whole day. It calls LogAudit.DeleteLog, then
' registers a client script that closes the dialog and rebinds the caller, or shows a localized
' alert if anything throws.
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.Logs

Partial Public Class LogAuditDelete
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The access check runs before anything else, on postbacks as well as the first load.
        Security.User.CheckAdminItemAccess("/GalnoVan/Reports/LogsAudit.aspx")
        If Not IsPostBack Then
            TrataRegionalization()
        End If
        Page.Title = MngGlossary.GetText("logAudit")
    End Sub

    Private Sub TrataRegionalization()
        lblcategory.Text = Globalization.Glossary.GetText("category")
        lbldatefrom.Text = Globalization.Glossary.GetText("from")
        lbldateto.Text = Globalization.Glossary.GetText("msgto")
        btnok.Text = Globalization.Glossary.GetText("ok")
        btncancel.Value = Globalization.Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")
        datefrom.Text = DrataVia.Library.DateTime.ToShortDate(Now)
        dateto.Text = DrataVia.Library.DateTime.ToShortDate(Now)
        MontaCombos()
    End Sub

    Private Sub MontaCombos()
        lstcategory.DataSource = LogAudit.ListLogCategories("")
        lstcategory.DataBind()
        ' The inserted first item has an empty value, so when no category is picked, SelectedValue
        ' passes "" to DeleteLog.
        lstcategory.Items.Insert(0, New ListItem(Globalization.Glossary.GetText("msgselect"), ""))

    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnok.Click
        Try
            Dim fdtFrom As Date
            Dim fdtTo As Date

            ' A missing date ends the handler silently, with no message and no script.
            If Not datefrom.SelectedDate.HasValue Then Exit Sub
            If Not dateto.SelectedDate.HasValue Then Exit Sub
            fdtFrom = datefrom.SelectedDate.Value
            ' The end date is pushed to 23:59:59 of the picked day, so entries from that whole day
            ' fall inside the deleted range.
            fdtTo = dateto.SelectedDate.Value.AddHours(23).AddMinutes(59).AddSeconds(59)
            LogAudit.DeleteLog(fdtFrom, fdtTo, lstcategory.SelectedValue)
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
        Catch ex As Exception
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" + MngGlossary.GetText("errlogdel") + "');", True)
        End Try
    End Sub

End Class
