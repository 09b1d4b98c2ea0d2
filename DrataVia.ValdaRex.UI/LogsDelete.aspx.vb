' Lets an administrator delete access-log entries between two picked dates. Access is checked on
' every request against the reports item path, and labels are localized on first load. On OK the
' dates are parsed, the end is widened to the last moment of its day and AccessLogs.DeleteItems is
' called. A startup script then tells the client to close and rebind.
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization

Public Class LogsDelete
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Security.User.CheckAdminItemAccess("/WFAdmin/Reports/Logs.aspx")
        If Not IsPostBack Then
            TrataRegionalization()
        End If
        Page.Title = MngGlossary.GetText("logmessages")
    End Sub

    Private Sub TrataRegionalization()
        lbldatefrom.Text = Glossary.GetText("from")
        lbldateto.Text = Glossary.GetText("msgto")
        btnok.Text = Glossary.GetText("ok")
        btncancel.Value = Glossary.GetText("cancel")
        ' Cancel is a client-side input that runs a script function instead of posting back.
        btncancel.Attributes.Add("onclick", "CancelEdit();")
    End Sub

    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnok.Click
        Try
            ' If either date is missing, the page shows the same alert as a failed delete and
            ' nothing is deleted.
            If (datefrom.Text = "" Or dateto.Text = "") Then
                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" + MngGlossary.GetText("errlogdel") + "');", True)
            Else
                Dim dttFrom As DateTime = CDate(datefrom.Text)
                Dim dttTo As DateTime = CDate(dateto.Text)

                ' Extends the end to 23:59:59.997 so entries from the whole chosen last day are deleted.
                dttTo = dttTo.AddHours(23)
                dttTo = dttTo.AddMinutes(59)
                dttTo = dttTo.AddSeconds(59)
                dttTo = dttTo.AddMilliseconds(997)

                AccessLogs.DeleteItems(dttFrom, dttTo)

                Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)
            End If
        Catch ex As Exception
            ' Any exception, whether from CDate on unparsable text or from the delete, ends in the
            ' error alert and the dialog stays open.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" + MngGlossary.GetText("errlogdel") + "');", True)
        End Try
    End Sub
End Class
