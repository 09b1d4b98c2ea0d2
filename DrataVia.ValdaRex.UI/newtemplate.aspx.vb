' Drives a page template: Load localizes the header labels through MngGlossary, writes a cache
' entry and may inject a workflow loader control, while PreRender fills the user area and the
' logos. Settings.CurrentUser is read in both stages, and when it is Nothing the greeting, photo
' and tooltip stay unset and the user panel is hidden. The WFRegistration control reports its
' outcome through an event that becomes a client startup script.
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports DrataVia.ValdaRex.Management
Imports DrataVia.ValdaRex.PortalCore

Public Class newtemplate
    Inherits DrataVia.ValdaRex.PortalCore.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        TrataRegionalization()
        DrataVia.Library.CacheManagement.SaveToCache("ztemplate2022", "")
        DrataVia.Library.CacheManagement.SaveToCache("ztemplate2022", "true")
        CheckLoadWorkflow()

    End Sub


    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        ' The user panel is shown only while a current user exists; the null check tolerates
        ' markup without this placeholder.
        If phUserInfo IsNot Nothing Then
            phUserInfo.Visible = Settings.CurrentUser IsNot Nothing
        End If

        If Settings.CurrentUser IsNot Nothing Then

            ' The profile file is read from disk under the users path and inlined as a data URI;
            ' a missing file falls back to the default photo.
            If Not String.IsNullOrWhiteSpace(Settings.CurrentUser.Image1) AndAlso System.IO.File.Exists(Server.MapPath(Settings.AppSettings.Paths.Users & Settings.CurrentUser.Id & "/" & Settings.CurrentUser.Image1)) Then
                'busca a imagem do perfil de usuário no portal

                imgUser.Src = String.Format("data:image/png;base64,{0}",
                                            System.Convert.ToBase64String(
                                            System.IO.File.ReadAllBytes(Server.MapPath(Settings.AppSettings.Paths.Users & Settings.CurrentUser.Id & "/" & Settings.CurrentUser.Image1))))
            Else
                'busca do studio
                imgUser.Src = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAC0AAAAtCAQAAACQEyoRAAAAoklEQVR4Ae3WuQ0DMAxDUY6RWVxqCbfZfwmnSmd8EGbuCOqfb5la12fV79Jz1aamTQM71mVTY82Ennv2jvPcZcBUBXQE07YAXQaMuKI546aI59x00003/X467Xxv6NfBvOvkb6xkzjld7/rRg3nDdqR05ekpof15+6lPnE8583Fi1QFqDiAj9B4OoIO5mrFY0Vxx/gpZuD0KWcAVAlBNv46+AR5dvGwF+g/lAAAAAElFTkSuQmCC"
            End If

            ' The tooltip uses the full name, whereas the greeting label uses the user's ToString.
            imgUser.Attributes.Add("title", Settings.CurrentUser.FullName)

        End If

        'carrega o logotipo do usuário, se houver
        If imagelogo IsNot Nothing AndAlso imagelogo2 IsNot Nothing Then

            If Not String.IsNullOrWhiteSpace(Settings.AppSettings.Logo) Then
                'busca a imagem do portal
                imagelogo.Src = String.Format("{0}Theme/{1}", Settings.AppSettings.Paths.AppData, Settings.AppSettings.Logo)
                ' Both logo controls get the same source: with AppData "/data/" and Logo "x.png"
                ' each becomes "/data/Theme/x.png", while an empty or whitespace Logo selects the
                ' bundled image.
                imagelogo2.Src = String.Format("{0}Theme/{1}", Settings.AppSettings.Paths.AppData, Settings.AppSettings.Logo)
            Else
                'busca do studio
                imagelogo.Src = "/WFResources/Themes/images/lorvavex.png"
                imagelogo2.Src = "/WFResources/Themes/images/lorvavex.png"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every label except the greeting is set whether or not a user is signed in; the greeting
    ''' reads "&lt;hello text&gt;, &lt;user&gt;".
    ''' </summary>
    Private Sub TrataRegionalization()

        If Settings.CurrentUser IsNot Nothing Then
            nomedapessoalabel.Text = String.Format("{0}, {1}", MngGlossary.GetText("hello"), Settings.CurrentUser.ToString)

        End If
        meudadosbutton.Text = MngGlossary.GetText("mydata")
        registrationmodal.Attributes.Add("data-title", MngGlossary.GetText("mydata"))
        logoffbutton.Text = MngGlossary.GetText("logoff")
        portalbuttonlabel.Text = MngGlossary.GetText("portal")
        studiobuttonlabel.Text = MngGlossary.GetText("studio")
        editarportallabel.Text = MngGlossary.GetText("editportal")

    End Sub

    ''' <summary>
    ''' A failure shows the message in an alert and a success closes the modal; nothing is emitted
    ''' when the panel is absent.
    ''' </summary>
    Private Sub WFRegistration_SendRegistrationReturnMessage(Failed As Boolean, CompleteMessage As String) Handles WFRegistration.SendRegistrationReturnMessage

        If pnlRegistration IsNot Nothing Then

            If Failed Then
                ' JavaScriptStringEncode escapes quotes and line breaks, so the message cannot end
                ' the single-quoted literal.
                ScriptManager.RegisterStartupScript(pnlRegistration, GetType(String), "RegistrationError", String.Format("alert('{0}');", System.Web.HttpUtility.JavaScriptStringEncode(CompleteMessage)), True)
            Else
                ' Both branches use the key "RegistrationError", and ScriptManager registers a
                ' given type and key only once per request.
                ScriptManager.RegisterStartupScript(pnlRegistration, GetType(String), "RegistrationError", "modalController.closeModal('registrationmodal');", True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the current culture's two-letter language code, for example "pt" under pt-BR.
    ''' </summary>
    Public Function GetRegionalization() As String
        Return CultureInfo.CurrentCulture.TwoLetterISOLanguageName
    End Function

    Private Sub CheckLoadWorkflow()

        ' The setting defaults to False; requiring an empty placeholder means a placeholder that
        ' already holds controls never gets a second loader.
        If DrataVia.Library.Settings.GetSetting(Of Boolean)("Lorvavex.Workflow.AddLorvavexScriptsToTemplate", False) AndAlso phWorkflow IsNot Nothing AndAlso phWorkflow.Controls.Count = 0 Then

            Dim workflowloader As Control = Me.Page.LoadControl("/WFContent/Modules/WFWorkflow/LorvavexLoader.ascx")
            workflowloader.ID = "RootLorvavexLoader"
            phWorkflow.Controls.Add(workflowloader)

        End If

    End Sub

End Class
