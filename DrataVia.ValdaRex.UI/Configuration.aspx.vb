' An ASP.NET admin page for editing site-wide settings. Page_Load runs an admin access check on
' every request. On the first request it fills captions and the view-state choices, binds the
' container and template lists, and then shows the stored settings. Order matters: LoadSettings
' selects values in lists that TrataRegionalization and LoadCombos must fill first. On postback,
' the button handlers write the form back to Management.Settings.AppSettings, encrypt or decrypt
' web.config sections, or clear caches.
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.ValdaRex.PortalCore.Security
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.ValueObjects
Imports DrataVia.ValdaRex.Management
Imports DrataVia.Globalization
Imports DrataVia.DataMapper.DMPAttributes.Interfaces

Public Class Configuration
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        ' The check runs before any other work, on postbacks as well, so button handlers are
        ' reached only after it.
        PortalCore.Security.User.CheckAdminItemAccess("/WFAdmin/Management/Configuration.aspx")

        If Not IsPostBack Then

            TrataRegionalization()
            LoadCombos()
            LoadSettings()
            LoadPageTemplates()

        End If

        ' This runs on every request and replaces the edition-style title that
        ' TrataRegionalization set on the first load.
        MyBase.Page.Title = MngGlossary.GetText("configpage")

    End Sub
    Private Sub LoadPageTemplates()

        lsttemplates.DataSource = Management.Settings.ListPageTemplates
        lsttemplates.DataBind()

    End Sub
    Private Sub LoadCombos()

        Dim oSorts As New List(Of ISortCriteria)
        ' The item values are container Ids, which LoadSettings later matches against the stored
        ' DefaultContainer.
        lstcontainer.DataTextField = "Title"
        lstcontainer.DataValueField = "Id"

        oSorts.Add(DataMapper.Sort.CreateSortCriteria("Title", True))
        lstcontainer.DataSource = Management.Container.List(oSorts, Nothing)
        lstcontainer.DataBind()

    End Sub

    Private Sub TrataRegionalization()

        litGeneral.Text = MngGlossary.GetText("general")
        litConfigEnc.Text = MngGlossary.GetText("configprotection")
        litConfigEncDesc.Text = MngGlossary.GetText("configprotectiondesc")
        litCaches.Text = MngGlossary.GetText("caches")
        litClearCacheDesc.Text = MngGlossary.GetText("clearcachedesc")
        lblsitetitle.Text = String.Format(Glossary.GetText("msgtitlem"), Glossary.GetText("site").ToLower)
        lblcontainer.Text = MngGlossary.GetText("defcontainer")
        lbltemplate.Text = MngGlossary.GetText("deftemplate")
        chkcompatibility.Text = MngGlossary.GetText("compat")
        chkemaillogin.Text = MngGlossary.GetText("emaillogin")
        chkexport.Text = MngGlossary.GetText("pageexport")
        chkselfregistering.Text = MngGlossary.GetText("selfregister")
        lbllogintext.Text = MngGlossary.GetText("logintext")
        lbllanguages.Text = MngGlossary.GetText("languages")
        lblbasepath.Text = MngGlossary.GetText("basepath")
        btnencconfig.Text = MngGlossary.GetText("encconfig")
        btndecconfig.Text = MngGlossary.GetText("decconfig")
        btnok.Text = Glossary.GetText("ok")
        btClearCaches.Text = MngGlossary.GetText("clearcache")
        MyBase.Page.Title = String.Format(Glossary.GetText("edition"), MngGlossary.GetText("config").ToLower)
        lblviewstate.Text = "ViewState"
        ' Each item's value is the enum's byte value as text. LoadSettings and btnok_Click convert
        ' between that text and the byte with CByte, so these values must stay numeric.
        lstviewstate.Items.Add(New ListItem("Default", CByte(DrataVia.ValdaRex.ValueObjects.Settings.ViewStateTypes.Default)))
        lstviewstate.Items.Add(New ListItem("Compressed", CByte(DrataVia.ValdaRex.ValueObjects.Settings.ViewStateTypes.Compressed)))
        lstviewstate.Items.Add(New ListItem("Hidden", CByte(DrataVia.ValdaRex.ValueObjects.Settings.ViewStateTypes.Hidden)))
        ' The first entry is the fallback when the stored type matches no item.
        lstviewstate.SelectedIndex = 0

    End Sub

    Private Sub LoadSettings()

        Dim oSettings As DrataVia.ValdaRex.ValueObjects.Settings = Management.Settings.AppSettings

        chkcompatibility.Checked = oSettings.CompatibilityMode
        ' The stored container is selected only if that Id is in the bound list; otherwise the
        ' list keeps its default selection.
        If lstcontainer.Items.FindByValue(oSettings.DefaultContainer) IsNot Nothing Then
            ' ClearSelection is called first so that only the stored item ends up selected.
            lstcontainer.ClearSelection()
            lstcontainer.Items.FindByValue(oSettings.DefaultContainer).Selected = True
        End If
        lsttemplates.SelectedValue = oSettings.DefaultTemplate
        chkemaillogin.Checked = oSettings.EmailLogin
        chkexport.Checked = oSettings.EnablePageExport
        chkselfregistering.Checked = oSettings.EnableSelfRegistering
        txtlanguages.Text = oSettings.Languages
        txtlogintext.Text = oSettings.LoginText
        txtbasepath.Text = oSettings.BasePath
        txttitle.Text = oSettings.SiteTitle
        If lstviewstate.Items.FindByValue(CByte(oSettings.ViewstateType)) IsNot Nothing Then
            lstviewstate.ClearSelection()
            lstviewstate.Items.FindByValue(CByte(oSettings.ViewstateType)).Selected = True
        End If
        ' This only clears the local reference.
        oSettings = Nothing

    End Sub

    Protected Sub btnok_Click(sender As Object, e As System.EventArgs) Handles btnok.Click

        Try
            ' The current settings object is read, changed field by field and assigned back, so
            ' properties this form does not touch keep their stored values.
            Dim oSettings As DrataVia.ValdaRex.ValueObjects.Settings = Management.Settings.AppSettings
            oSettings.CompatibilityMode = chkcompatibility.Checked
            oSettings.DefaultContainer = lstcontainer.SelectedValue
            oSettings.DefaultTemplate = lsttemplates.SelectedValue
            oSettings.EmailLogin = chkemaillogin.Checked
            oSettings.EnablePageExport = chkexport.Checked
            oSettings.EnableSelfRegistering = chkselfregistering.Checked
            oSettings.Languages = txtlanguages.Text
            oSettings.LoginText = txtlogintext.Text
            oSettings.SiteTitle = txttitle.Text
            ' SelectedValue is the byte text set in TrataRegionalization, for example the
            ' Compressed item's value, and CByte turns it back into the enum's byte.
            oSettings.ViewstateType = CByte(lstviewstate.SelectedValue)
            Management.Settings.AppSettings = oSettings

            ' The localized message is placed inside a JavaScript alert that runs when the page
            ' reloads. The "UpdOK" and "Error" keys keep the two scripts apart.
            MyBase.Page.ClientScript.RegisterStartupScript(MyBase.Page.GetType, "UpdOK", "alert('" & String.Format(Glossary.GetText("msgupdateokf"), MngGlossary.GetText("config")) & "');", True)
        Catch ex As Exception
            ' Any exception raised while reading, setting or saving is logged with the
            ' configuration update error code, and the user gets an alert instead of an error
            ' page.
            Monitoring.Events.Raise(EventTypes.Error, "Configuration Update", ex.ToString, EventCodes.Configuration_UpdateError, ex)
            MyBase.Page.ClientScript.RegisterStartupScript(MyBase.Page.GetType, "Error", "alert('" & String.Format(Glossary.GetText("errupdatef"), MngGlossary.GetText("config")) & "');", True)
        End Try

    End Sub

    Protected Sub btnencconfig_Click(sender As Object, e As EventArgs) Handles btnencconfig.Click

        ' There is no Try block here, so an exception in one section stops the sections that
        ' follow it.
        DrataVia.Library.Encryption.EncryptWebConfigSection("connectionStrings")
        DrataVia.Library.Encryption.EncryptWebConfigSection("appSettings")
        DrataVia.Library.Encryption.EncryptWebConfigSection("system.net/mailSettings")

    End Sub

    Protected Sub btndecconfig_Click(sender As Object, e As EventArgs) Handles btndecconfig.Click

        ' These are the same three sections, given by name, that btnencconfig_Click encrypts.
        DrataVia.Library.Encryption.DecryptWebConfigSection("connectionStrings")
        DrataVia.Library.Encryption.DecryptWebConfigSection("appSettings")
        DrataVia.Library.Encryption.DecryptWebConfigSection("system.net/mailSettings")

    End Sub

    Private Sub btClearCaches_Click(sender As Object, e As EventArgs) Handles btClearCaches.Click

        ' This handler has no success alert and no error handling.
        CacheManagement.ClearAllCache()

    End Sub
End Class
