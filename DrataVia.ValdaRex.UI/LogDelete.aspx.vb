' Lets an administrator delete log entries by date range, category and type. Page_Load checks
' access on every request, and on the first load only it fills the labels, today's dates and both
' lists through TrataRegionalization and MontaCombos. btnok_Click then reads the chosen range and
' filters and calls DeleteLog. On success it closes the dialog through the client CloseAndRebind
' script; on failure it shows a localized alert.
Imports DrataVia.ValdaRex.PortalCore
Imports DrataVia.Logs
Imports DrataVia.Globalization
Imports DrataVia.ValdaRex.Management


Partial Class LogDelete
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        '[Control Layer] Verifica permissao
        ' The access check runs on every request, postbacks (the delete below) included.
        Security.User.CheckAdminItemAccess("/WFAdmin/Reports/Logs.aspx")

        ' The labels and lists are set only on the first load. Later postbacks keep the list
        ' items and dates through view state.
        If Not IsPostBack Then
            TrataRegionalization()
        End If


        '[UI Layer]
        Page.Title = DrataVia.ValdaRex.Management.MngGlossary.GetText("logmessages")

    End Sub


    Private Sub TrataRegionalization()

        lbltype.Text = DrataVia.ValdaRex.Management.MngGlossary.GetText("type")
        lblcategory.Text = DrataVia.Globalization.Glossary.GetText("category")

        lbldatefrom.Text = DrataVia.Globalization.Glossary.GetText("from")
        lbldateto.Text = DrataVia.Globalization.Glossary.GetText("msgto")

        btnok.Text = DrataVia.Globalization.Glossary.GetText("ok")
        btncancel.Value = DrataVia.Globalization.Glossary.GetText("cancel")
        btncancel.Attributes.Add("onclick", "CancelEdit();")

        ' Both dates start at today, so the default range covers a single day.
        datefrom.Text = DrataVia.Library.DateTime.ToShortDate(Now)
        dateto.Text = DrataVia.Library.DateTime.ToShortDate(Now)


        MontaCombos()
    End Sub

    Private Sub MontaCombos()
        ' Values are fixed type codes and are not in display order; the first entry, value 0, is
        ' the no-selection choice, which btnok_Click passes to DeleteLog as 0.
        lsttype.Items.Add(New ListItem(DrataVia.Globalization.Glossary.GetText("msgselect"), CStr(0)))
        lsttype.Items.Add(New ListItem(DrataVia.ValdaRex.Management.MngGlossary.GetText("audit"), CStr(1)))
        lsttype.Items.Add(New ListItem(DrataVia.ValdaRex.Management.MngGlossary.GetText("criticalerr"), CStr(3)))
        lsttype.Items.Add(New ListItem(DrataVia.ValdaRex.Management.MngGlossary.GetText("ncriticalerr"), CStr(4)))
        lsttype.Items.Add(New ListItem(DrataVia.ValdaRex.Management.MngGlossary.GetText("daerror"), CStr(6)))
        lsttype.Items.Add(New ListItem(DrataVia.ValdaRex.Management.MngGlossary.GetText("generror"), CStr(7)))
        lsttype.Items.Add(New ListItem(DrataVia.ValdaRex.Management.MngGlossary.GetText("performance"), CStr(5)))
        lsttype.Items.Add(New ListItem(DrataVia.ValdaRex.Management.MngGlossary.GetText("tracking"), CStr(8)))
        lsttype.Items.Add(New ListItem(DrataVia.ValdaRex.Management.MngGlossary.GetText("warning"), CStr(2)))

        lstcategory.DataSource = DrataVia.Logs.Log.ListLogCategories("")
        lstcategory.DataBind()
        ' Inserted at index 0 after binding, so the placeholder with an empty value heads the
        ' category list; that empty string reaches DeleteLog when no category is chosen.
        lstcategory.Items.Insert(0, New ListItem(DrataVia.Globalization.Glossary.GetText("msgselect"), ""))

    End Sub


    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnok.Click
        Try
            ' A missing date ends the click with no deletion and no script, so the dialog stays
            ' open.
            If Not datefrom.SelectedDate.HasValue Then Return
            If Not dateto.SelectedDate.HasValue Then Return
            ' Moves the end date to 23:59:59, so a midnight value for the chosen day takes in
            ' every entry logged that day.
            Dim tipodatato As Date = dateto.SelectedDate.Value.AddHours(23).AddMinutes(59).AddSeconds(59)
            DrataVia.Logs.Log.DeleteLog(datefrom.SelectedDate.Value, tipodatato, lstcategory.SelectedValue, CInt(lsttype.SelectedValue))

            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Close", "CloseAndRebind();", True)

        Catch ex As Exception
            ' Any exception from the delete ends here: the user sees the localized error and the
            ' dialog stays open for another try.
            Page.ClientScript.RegisterStartupScript(Page.GetType(), "Error", "alert('" + DrataVia.ValdaRex.Management.MngGlossary.GetText("errlogdel") + "');", True)
        End Try

    End Sub


End Class
